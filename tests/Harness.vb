Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the program's private members, as the tests drive the form through its own handlers.
''' </summary>
Module Harness
    ''' <summary>
    ''' These flags find members at any access level, instance or static.
    ''' </summary>
    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Function CallPrivate(Target As Object, Name As String, ParamArray Args() As Object) As Object
        ' The method is matched by name and argument count only, taking the first such overload;
        ' argument types are not compared.
        Dim Method = Target.GetType().GetMethods(Any).First(Function(m) m.Name = Name AndAlso m.GetParameters().Length = Args.Length)
        Try
            Return Method.Invoke(Target, Args)
        Catch ex As TargetInvocationException
            ' Rethrowing the inner exception lets tests see the handler's own exception type and
            ' message, as Assert.Throws needs.
            Throw ex.InnerException
        End Try
    End Function

    Function GetPrivate(Target As Object, Name As String) As Object
        Return FieldOf(Target, Name).GetValue(Target)
    End Function

    Sub SetPrivate(Target As Object, Name As String, Value As Object)
        FieldOf(Target, Name).SetValue(Target, Value)
    End Sub

    Private Function FieldOf(Target As Object, Name As String) As FieldInfo
        Dim T As Type = Target.GetType()
        ' GetField does not return private fields declared in base classes, so the search climbs
        ' the type chain to the declaring class. A name declared nowhere ends with T becoming
        ' Nothing and an exception.
        Do Until T.GetField(Name, Any) IsNot Nothing
            T = T.BaseType
        Loop
        Return T.GetField(Name, Any)
    End Function

    ''' <summary>Runs the UI thread's messages until Done or the time is up.</summary>
    Function PumpUntil(Done As Func(Of Boolean), Optional Seconds As Double = 10) As Boolean
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        ' Done is tested before the deadline, so a condition already true returns at once. A
        ' timeout returns False for the caller to assert.
        Do Until Done()
            If Now > Deadline Then Return False
            ' DoEvents lets timers, control events and invoked callbacks run on this thread while
            ' it waits.
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Runs Action, answers the message box it shows with Answer and returns the box's text.
    ''' </summary>
    Function AnswerMessageBox(Action As Action, Answer As DialogResult) As String
        Dim Text As String = Nothing
        Using Watch As New Timer With {.Interval = 50}
            AddHandler Watch.Tick,
                Sub()
                    ' The box is found by its type name; the timer tick runs inside the box's
                    ' modal loop.
                    Dim Box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    If Box IsNot Nothing Then
                        Watch.Stop()
                        Text = GetPrivate(Box, "msgbox_text")
                        ' Setting DialogResult closes the modal box and lets Action return. If no
                        ' box ever appears, Text stays Nothing.
                        Box.DialogResult = Answer
                    End If
                End Sub
            Watch.Start()
            Action()
        End Using
        Return Text
    End Function

    ''' <summary>The main form as My.MyApplication makes it, shown and loaded.</summary>
    Function StartDesigner() As frmFrontend
        ' This is the My.Forms default instance. Once CloseDesigner has disposed it, the next
        ' access creates a new form, so each test starts from the defaults.
        Dim Form As frmFrontend = Global.AnalyzerFrontendDesigner.My.MyProject.Forms.frmFrontend
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    Sub CloseDesigner(Form As frmFrontend)
        ' Clearing the changed flag stops Close from asking about an unsaved design.
        SetPrivate(Form, "_designchanged", False)
        Form.Close()
        Form.Dispose()
        Application.DoEvents()
    End Sub

    Function Gauge(Form As frmFrontend, Column As Integer) As EqualizerGauge
        ' Row 0 of the preview holds the gauges and row 1 the tone buttons, one of each per
        ' column.
        Return Form.tlpPreview.GetControlFromPosition(Column, 0)
    End Function

    Function ToneButton(Form As frmFrontend, Column As Integer) As RadioButton
        Return Form.tlpPreview.GetControlFromPosition(Column, 1)
    End Function

    ''' <summary>Types Text into a field and leaves it, as a user does.</summary>
    Sub Enter(Form As frmFrontend, Field As TextBox, Text As String)
        CallPrivate(Form, "Edit_Enter", Field, EventArgs.Empty)
        Field.Text = Text
        ' tbFSL has its own leave handler, while every other field here goes through
        ' Behaviour_Leave.
        CallPrivate(Form, If(Field Is Form.tbFSL, "tbFSL_Leave", "Behaviour_Leave"), Field, EventArgs.Empty)
    End Sub
End Module
