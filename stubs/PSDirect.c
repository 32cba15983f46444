/*
 * Stand-in for PSDirect.dll, the native Windows library that PSHelper declares in Module1 and that
 * cannot be had here. Built as libPSDirect.so, which Mono loads for "PSDirect.dll".
 * Converting and rendering are real: they are handed to Ghostscript's library.
 * The printer is a device and is not rebuilt: a printer is a plain folder named after it inside the
 * folder that the environment variable PSDIRECT_PRINTERS names, and each job is a file in it,
 * numbered in arrival order (job0001.ps, job0002.pdf, ...). A folder holding a file named
 * "postscript" is a PostScript printer.
 * Module1's Declare Unicode passes each String as VBByRefStr, which Mono hands over as UTF-8 text,
 * not UTF-16; a Boolean arrives as a four-byte BOOL.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>
#include <ghostscript/iapi.h>
#include <ghostscript/ierrors.h>

/* The printer's folder into dir; 0 when the printer does not exist. */
static int printer_dir(const char *printer, char *dir, size_t n)
{
    const char *root = getenv("PSDIRECT_PRINTERS");
    struct stat st;
    if (!root || !printer || !*printer)
        return 0;
    snprintf(dir, n, "%s/%s", root, printer);
    return stat(dir, &st) == 0 && S_ISDIR(st.st_mode);
}

static int exists(const char *path)
{
    return access(path, F_OK) == 0;
}

/* The next free job file of the folder, with the extension ext. */
static void next_job(const char *dir, const char *ext, char *path, size_t n)
{
    char ps[4200], pdf[4200];
    for (int i = 1;; i++) {
        snprintf(ps, sizeof ps, "%s/job%04d.ps", dir, i);
        snprintf(pdf, sizeof pdf, "%s/job%04d.pdf", dir, i);
        if (!exists(ps) && !exists(pdf)) {
            snprintf(path, n, "%s/job%04d.%s", dir, i, ext);
            return;
        }
    }
}

/* Runs Ghostscript with the given arguments; 0 on success. */
static int ghostscript(int argc, char **argv)
{
    void *gs = NULL;
    int rc = gsapi_new_instance(&gs, NULL);
    if (rc < 0)
        return rc;
    gsapi_set_arg_encoding(gs, GS_ARG_ENCODING_UTF8);
    rc = gsapi_init_with_args(gs, argc, argv);
    int rc2 = gsapi_exit(gs);
    if (rc == 0 || rc == gs_error_Quit)
        rc = rc2;
    gsapi_delete_instance(gs);
    return rc;
}

int IsPSPrinter(const char *printer)
{
    char dir[4096], flag[4200];
    if (!printer_dir(printer, dir, sizeof dir))
        return 0;
    snprintf(flag, sizeof flag, "%s/postscript", dir);
    return exists(flag);
}

int PS2Printer(const char *printer, const char *file, int copies)
{
    char dir[4096], job[4200], buf[65536];
    size_t got;
    if (!printer_dir(printer, dir, sizeof dir))
        return 0;
    for (int c = 0; c < copies; c++) {
        FILE *in = fopen(file, "rb"), *out;
        if (!in)
            return 0;
        next_job(dir, "ps", job, sizeof job);
        out = fopen(job, "wb");
        if (!out) {
            fclose(in);
            return 0;
        }
        while ((got = fread(buf, 1, sizeof buf, in)) > 0)
            fwrite(buf, 1, got, out);
        fclose(in);
        if (fclose(out) != 0)
            return 0;
    }
    return 1;
}

int GSPrintFile(const char *printer, const char *file, int from, int to, int copies, int color)
{
    char dir[4096], job[4200], output[4300], first[32], last[32];
    if (!printer_dir(printer, dir, sizeof dir))
        return -1;
    snprintf(first, sizeof first, "-dFirstPage=%d", from > 0 ? from : 1);
    snprintf(last, sizeof last, "-dLastPage=%d", to);
    for (int c = 0; c < copies; c++) {
        char *argv[12];
        int argc = 0;
        next_job(dir, "pdf", job, sizeof job);
        snprintf(output, sizeof output, "-sOutputFile=%s", job);
        argv[argc++] = "PSDirect";
        argv[argc++] = "-q";
        argv[argc++] = "-dSAFER";
        argv[argc++] = "-dBATCH";
        argv[argc++] = "-dNOPAUSE";
        argv[argc++] = "-sDEVICE=pdfwrite";
        argv[argc++] = first;
        if (to >= 0)
            argv[argc++] = last;
        if (!color) {
            argv[argc++] = "-sColorConversionStrategy=Gray";
            argv[argc++] = "-dProcessColorModel=/DeviceGray";
        }
        argv[argc++] = output;
        argv[argc++] = (char *)file;
        if (ghostscript(argc, argv) != 0)
            return -1;
    }
    return 0;
}

int GSConvertFile(const char *format, const char *source, const char *destination)
{
    static const char *devices[][2] = {
        {"pdf", "pdfwrite"}, {"png", "png16m"}, {"jpg", "jpeg"}, {"jpeg", "jpeg"},
        {"tif", "tiff24nc"}, {"tiff", "tiff24nc"}, {"bmp", "bmp16m"}, {"ps", "ps2write"},
        {"eps", "eps2write"}, {"txt", "txtwrite"}};
    char device[64], output[4200];
    const char *dev = NULL;
    for (size_t i = 0; i < sizeof devices / sizeof devices[0]; i++)
        if (strcmp(format, devices[i][0]) == 0)
            dev = devices[i][1];
    if (!dev)
        return -1;
    snprintf(device, sizeof device, "-sDEVICE=%s", dev);
    snprintf(output, sizeof output, "-sOutputFile=%s", destination);
    char *argv[] = {"PSDirect", "-q", "-dSAFER", "-dBATCH", "-dNOPAUSE", device, output, (char *)source};
    return ghostscript(sizeof argv / sizeof argv[0], argv);
}
