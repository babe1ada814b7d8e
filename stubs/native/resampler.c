/* Stand-in for Resampler_x64.dll (and Resampler_x86.dll), which Resampler loads with LoadLibrary:
   libsamplerate from Debian's libsamplerate0 does the resampling; this adds the 32-bit frame
   counts the program's SRC_DATA has, and four helpers:
   unsigned 8-bit PCM to float and back, stereo to mono and mono to stereo. */
#include <dlfcn.h>
#include <math.h>
#include <stdlib.h>
#include <samplerate.h>

/* SRC_DATA as the program lays it out: the frame counts are 32-bit, as long is on Windows. */
typedef struct {
    const float *data_in;
    float *data_out;
    int input_frames, output_frames;
    int input_frames_used, output_frames_gen;
    int end_of_input;
    double src_ratio;
} SRC_DATA32;

static void *library(void)
{
    static void *lib;
    if (!lib) lib = dlopen("libsamplerate.so.0", RTLD_NOW | RTLD_LOCAL);
    return lib;
}

#define REAL(name) ((__typeof__(&name))dlsym(library(), #name))

SRC_STATE *src_new_(int converter_type, int channels, int *error) __asm__("src_new");
SRC_STATE *src_new_(int converter_type, int channels, int *error)
{
    if (!library()) { *error = 1; return NULL; }
    return REAL(src_new)(converter_type, channels, error);
}

SRC_STATE *src_delete_(SRC_STATE *state) __asm__("src_delete");
SRC_STATE *src_delete_(SRC_STATE *state)
{
    return REAL(src_delete)(state);
}

int src_reset_(SRC_STATE *state) __asm__("src_reset");
int src_reset_(SRC_STATE *state)
{
    return REAL(src_reset)(state);
}

int src_process_(SRC_STATE *state, SRC_DATA32 *data) __asm__("src_process");
int src_process_(SRC_STATE *state, SRC_DATA32 *data)
{
    SRC_DATA real = {0};
    int error;
    real.data_in = data->data_in;
    real.data_out = data->data_out;
    real.input_frames = data->input_frames;
    real.output_frames = data->output_frames;
    real.end_of_input = data->end_of_input;
    real.src_ratio = data->src_ratio;
    error = REAL(src_process)(state, &real);
    data->input_frames_used = (int)real.input_frames_used;
    data->output_frames_gen = (int)real.output_frames_gen;
    return error;
}

const char *src_strerror_(int error) __asm__("src_strerror");
const char *src_strerror_(int error)
{
    return library() ? REAL(src_strerror)(error) : "libsamplerate.so.0 not found";
}

void src_short_to_float_array_(const short *in, float *out, int len) __asm__("src_short_to_float_array");
void src_short_to_float_array_(const short *in, float *out, int len)
{
    REAL(src_short_to_float_array)(in, out, len);
}

void src_float_to_short_array_(const float *in, short *out, int len) __asm__("src_float_to_short_array");
void src_float_to_short_array_(const float *in, short *out, int len)
{
    REAL(src_float_to_short_array)(in, out, len);
}

void src_uchar_to_float_array(const unsigned char *in, float *out, int len)
{
    int i;
    for (i = 0; i < len; i++) out[i] = (in[i] - 128) / 128.0f;
}

void src_float_to_uchar_array(const float *in, unsigned char *out, int len)
{
    int i;
    for (i = 0; i < len; i++) {
        long value = lrintf(in[i] * 128.0f) + 128;
        out[i] = value < 0 ? 0 : value > 255 ? 255 : (unsigned char)value;
    }
}

void src_stereo_to_mono(const float *in, float *out, int frames)
{
    int i;
    for (i = 0; i < frames; i++) out[i] = (in[2 * i] + in[2 * i + 1]) / 2;
}

void src_mono_to_stereo(const float *in, float *out, int frames)
{
    int i;
    for (i = frames - 1; i >= 0; i--) out[2 * i] = out[2 * i + 1] = in[i];
}
