Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the program's private members, as the tests drive the form through its own handlers.
''' </summary>
Module Harness
    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Function CallPrivate(Target As Object, Name As String, ParamArray Args() As Object) As Object
        Dim T As Type = If(TypeOf Target Is Type, Target, Target.GetType())
        Return T.GetMethod(Name, Any, Nothing, Array.ConvertAll(Args, Function(a) a.GetType()), Nothing).Invoke(If(TypeOf Target Is Type, Nothing, Target), Args)
    End Function

    Function GetPrivate(Target As Object, Name As String) As Object
        Dim T As Type = Target.GetType()
        Do Until T.GetField(Name, Any) IsNot Nothing
            T = T.BaseType
        Loop
        Return T.GetField(Name, Any).GetValue(Target)
    End Function

    ''' <summary>Runs the UI thread's messages until Done or the time is up.</summary>
    Function PumpUntil(Done As Func(Of Boolean), Optional Seconds As Double = 10) As Boolean
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until Done()
            If Now > Deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    ''' <summary>The main form as My.MyApplication makes it, shown and loaded.</summary>
    Function StartDesigner() As frmFrontend
        Dim Form As frmFrontend = Global.AnalyzerFrontendDesigner.My.MyProject.Forms.frmFrontend
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    Sub CloseDesigner(Form As frmFrontend)
        Form.GetType().GetField("_designchanged", Any).SetValue(Form, False)
        Form.Close()
        Form.Dispose()
        Application.DoEvents()
    End Sub
End Module
