/* Stand-in for the native GFL SDK 3.40 library (libgfl340.dll), which 003_plugingfl carries as
 * the resources libgfl340 / libgfl340_x64 and binds export by export (main.vb load_dll). No
 * package serves GFL, so this library exports the 15 functions main.vb binds, with the structures
 * laid out as main.vb marshals them, and does the decoding with libgdiplus' flat API: the format
 * table is libgdiplus' decoder list, and a file is loaded into a BGRA or BGR GFL bitmap.
 * EXIF reading and colour-depth conversion are not stood in for (see those functions). */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <ctype.h>
#include <iconv.h>
#include <pthread.h>
#include <sys/stat.h>

#define EXPORT __attribute__((visibility("default")))

/* ---- GFL types, as main.vb declares them ---- */
typedef int16_t GFL_ERROR;
enum { GFL_NO_ERROR = 0, GFL_ERROR_FILE_OPEN = 1, GFL_ERROR_NO_MEMORY = 5, GFL_ERROR_UNKNOWN_FORMAT = 6,
       GFL_ERROR_BAD_BITMAP = 7, GFL_ERROR_BAD_FORMAT_INDEX = 10, GFL_ERROR_BAD_PARAMETERS = 50 };
enum { GFL_BGR = 64, GFL_BGRA = 256 };
enum { GFL_BOTTOM = 16 };
enum { GFL_READ = 1 };

typedef struct {              /* main.GFL_BITMAP, default layout: 88 bytes with 8-byte pointers */
    int16_t Type, Origin;
    int32_t Width, Height;
    uint32_t BytesPerLine;
    int16_t LinePadding;
    uint16_t BitsPerComponent, ComponentsPerPixel, BytesPerPixel, Xdpi, Ydpi;
    int16_t TransparentIndex, Reserved;
    int32_t ColorUsed;
    void *ColorMap, *Data;
    char *Comment;
    void *MetaData;
    int32_t XOffset, YOffset;
    char *Name;
} GFL_BITMAP;

#pragma pack(push, 1)
typedef struct {              /* main.GFL_LOAD_PARAMS, Pack 1: 172 bytes with 8-byte pointers */
    uint32_t Flags;
    int32_t FormatIndex, ImageWanted;
    int16_t Origin, ColorModel;
    int32_t LinePadding;
    uint8_t DefaultAlpha, PsdNoAlphaForNonLayer, PngComposeWithAlpha, WMFHighResolution;
    int32_t Width, Height;
    uint32_t Offset;
    int16_t ChannelOrder, ChannelType;
    uint16_t PcdBase, EpsDpi;
    int32_t EpsWidth, EpsHeight;
    int16_t LutType, CompressRation;
    int32_t MaxFileSize, LutData, LutFilename;
    uint8_t CameraRawUseAutomaticBalance, CameraRawUseCameraBalance;
    int16_t Reserved4;
    int32_t CameraRawGamma, CameraRawBrightness, CameraRawRedScaling, CameraRawBlueScaling,
            CameraRawFilterDomain, CameraRawFilterRange;
    void *Callbacks[9];       /* LOAD_CALLBACK_STRUCT: Read, Tell, Seek, AllocateBitmap, ... */
    int32_t UserParams;
} GFL_LOAD_PARAMS;
#pragma pack(pop)

typedef struct {              /* main.GFL_FILE_INFORMATION: 184 bytes */
    int16_t Type, Origin;
    int32_t Width, Height, FormatIndex;
    char FormatName[8], Description[64];
    int16_t Xdpi, Ydpi, BitsPerComponent, ComponentsPerPixel;
    int32_t NumberOfImages, FileSize;
    int16_t ColorModel, Compression;
    char CompressionDescription[64];
    int32_t XOffset, YOffset, ExtraInfos;
} GFL_FILE_INFORMATION;

typedef struct {              /* main.GFL_FORMAT_INFORMATION: Size &HDC = 220 bytes */
    int32_t Index;
    char Name[8], Description[64];
    int32_t Status, NumberOfExtension;
    char Extension[16][8];
    uint8_t padding[8];
} GFL_FORMAT_INFORMATION;

typedef struct { uint32_t Flag, Tag; char *Name, *Value; } __attribute__((packed)) GFL_EXIF_ENTRY;
typedef struct { uint32_t NumberOfItems; GFL_EXIF_ENTRY *ItemsList; } GFL_EXIF_DATA;

_Static_assert(sizeof(void *) != 8 || sizeof(GFL_BITMAP) == 88, "GFL_BITMAP");
_Static_assert(sizeof(void *) != 8 || sizeof(GFL_LOAD_PARAMS) == 172, "GFL_LOAD_PARAMS");
_Static_assert(sizeof(GFL_FILE_INFORMATION) == 184, "GFL_FILE_INFORMATION");
_Static_assert(sizeof(GFL_FORMAT_INFORMATION) == 220, "GFL_FORMAT_INFORMATION");

/* ---- libgdiplus flat API (its own headers are not installed) ---- */
typedef uint16_t WCHAR;
typedef struct { uint32_t Data1; uint16_t Data2, Data3; uint8_t Data4[8]; } GUID;
typedef struct { uint32_t GdiplusVersion; void *DebugEventCallback; int SuppressBackgroundThread, SuppressExternalCodecs; } GdiplusStartupInput;
typedef struct {
    GUID Clsid, FormatID;
    const WCHAR *CodecName, *DllName, *FormatDescription, *FilenameExtension, *MimeType;
    uint32_t Flags, Version, SigCount, SigSize;
    const uint8_t *SigPattern, *SigMask;
} ImageCodecInfo;
typedef struct { uint32_t Width, Height; int32_t Stride; int32_t PixelFormat; void *Scan0; uintptr_t Reserved; } BitmapData;
typedef struct { int32_t X, Y, Width, Height; } GpRect;
typedef void GpImage;
typedef void GpGraphics;
enum { Ok = 0 };
enum { ImageTypeBitmap = 1 };
enum { ImageLockModeRead = 1 };
#define PixelFormat24bppRGB  0x00021808
#define PixelFormat32bppARGB 0x0026200A

int GdiplusStartup(uintptr_t *token, const GdiplusStartupInput *input, void *output);
void GdiplusShutdown(uintptr_t token);
int GdipGetImageDecodersSize(uint32_t *count, uint32_t *size);
int GdipGetImageDecoders(uint32_t count, uint32_t size, ImageCodecInfo *decoders);
int GdipLoadImageFromFile(const WCHAR *filename, GpImage **image);
int GdipDisposeImage(GpImage *image);
int GdipGetImageType(GpImage *image, int *type);
int GdipGetImageRawFormat(GpImage *image, GUID *format);
int GdipGetImageWidth(GpImage *image, uint32_t *width);
int GdipGetImageHeight(GpImage *image, uint32_t *height);
int GdipGetImageHorizontalResolution(GpImage *image, float *resolution);
int GdipGetImageVerticalResolution(GpImage *image, float *resolution);
int GdipImageGetFrameDimensionsCount(GpImage *image, uint32_t *count);
int GdipImageGetFrameDimensionsList(GpImage *image, GUID *dimensions, uint32_t count);
int GdipImageGetFrameCount(GpImage *image, const GUID *dimension, uint32_t *count);
int GdipImageSelectActiveFrame(GpImage *image, const GUID *dimension, uint32_t index);
int GdipCreateBitmapFromScan0(int32_t width, int32_t height, int32_t stride, int32_t format, uint8_t *scan0, GpImage **bitmap);
int GdipGetImageGraphicsContext(GpImage *image, GpGraphics **graphics);
int GdipDrawImageRectI(GpGraphics *graphics, GpImage *image, int32_t x, int32_t y, int32_t width, int32_t height);
int GdipDeleteGraphics(GpGraphics *graphics);
int GdipBitmapLockBits(GpImage *bitmap, const GpRect *rect, uint32_t flags, int32_t format, BitmapData *data);
int GdipBitmapUnlockBits(GpImage *bitmap, BitmapData *data);

/* ---- the format table: libgdiplus' decoders, built by gflLibraryInit ---- */
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int init_count;
static int format_count;
static GFL_FORMAT_INFORMATION *formats;
static GUID *format_ids;

static void copy_ascii(char *dst, size_t size, const WCHAR *src, int lower)
{
    size_t i = 0;
    for (; src && src[i] && i < size - 1; i++)
        dst[i] = (char)(lower ? tolower(src[i] & 0x7F) : (src[i] & 0x7F));
    dst[i] = 0;
}

static void build_format_table(void)
{
    uint32_t count = 0, size = 0;
    ImageCodecInfo *decoders;
    if (GdipGetImageDecodersSize(&count, &size) != Ok || !count || !(decoders = malloc(size))) return;
    if (GdipGetImageDecoders(count, size, decoders) == Ok) {
        formats = calloc(count, sizeof *formats);
        format_ids = calloc(count, sizeof *format_ids);
        for (uint32_t i = 0; formats && format_ids && i < count; i++) {
            GFL_FORMAT_INFORMATION *f = &formats[i];
            f->Index = (int32_t)i;
            f->Status = GFL_READ;
            /* "JPEG" -> name "jpeg"; "Built-in JPEG Codec" -> description. */
            copy_ascii(f->Name, sizeof f->Name, decoders[i].FormatDescription, 1);
            copy_ascii(f->Description, sizeof f->Description, decoders[i].CodecName, 0);
            /* "*.JPG;*.JPEG;*.JPE;*.JFIF" -> "jpg", "jpeg", "jpe", "jfif". */
            const WCHAR *e = decoders[i].FilenameExtension;
            while (e && *e && f->NumberOfExtension < 16) {
                while (*e == '*' || *e == '.' || *e == ';') e++;
                int n = 0;
                char *slot = f->Extension[f->NumberOfExtension];
                for (; *e && *e != ';'; e++)
                    if (n < 7) slot[n++] = (char)tolower(*e & 0x7F);
                if (n) f->NumberOfExtension++;
            }
            format_ids[i] = decoders[i].FormatID;
        }
        if (formats && format_ids) format_count = (int)count;
    }
    free(decoders);
}

static void free_format_table(void)
{
    free(formats); free(format_ids);
    formats = NULL; format_ids = NULL; format_count = 0;
}

/* Init and exit are counted: the plug-in calls them around every call, possibly from several
 * threads. libgdiplus' start-up state is process-wide and shared with Mono's System.Drawing, and
 * libgdiplus hands its token only to the first GdiplusStartup: so libgdiplus is started here only
 * when nothing has started it (it then lists no decoders), and shut down again on the last exit,
 * leaving the token to System.Drawing (with token 0 its Image.Dispose frees nothing). */
static uintptr_t started_token;
EXPORT int16_t gflLibraryInit(void)
{
    pthread_mutex_lock(&lock);
    if (init_count++ == 0) {
        uint32_t count = 0, size = 0;
        GdiplusStartupInput input = { 1, NULL, 0, 0 };
        if (GdipGetImageDecodersSize(&count, &size) != Ok || !count) GdiplusStartup(&started_token, &input, NULL);
        build_format_table();
    }
    pthread_mutex_unlock(&lock);
    return GFL_NO_ERROR;
}

EXPORT void gflLibraryExit(void)
{
    pthread_mutex_lock(&lock);
    if (init_count > 0 && --init_count == 0) {
        free_format_table();
        if (started_token) GdiplusShutdown(started_token);
        started_token = 0;
    }
    pthread_mutex_unlock(&lock);
}

EXPORT int32_t gflGetNumberOfFormat(void)
{
    pthread_mutex_lock(&lock);
    int32_t count = format_count;
    pthread_mutex_unlock(&lock);
    return count;
}

EXPORT GFL_ERROR gflGetFormatInformationByIndex(int32_t index, GFL_FORMAT_INFORMATION *info)
{
    GFL_ERROR err = GFL_ERROR_BAD_FORMAT_INDEX;
    pthread_mutex_lock(&lock);
    if (index >= 0 && index < format_count) {
        *info = formats[index];
        err = GFL_NO_ERROR;
    }
    pthread_mutex_unlock(&lock);
    return err;
}

EXPORT void gflGetDefaultLoadParams(GFL_LOAD_PARAMS *params)
{
    memset(params, 0, sizeof *params);
    params->FormatIndex = -1;      /* auto format */
    params->ColorModel = GFL_BGRA;
    params->LinePadding = 1;
    params->DefaultAlpha = 255;
}

/* ---- loading ---- */

/* The names come from a Windows program: UTF-8 (Mono's marshalling), '\' as separator. */
static WCHAR *to_utf16_path(char *path)
{
    size_t in_left = strlen(path), out_left = in_left * sizeof(WCHAR);
    char *in = path;
    WCHAR *wide = calloc(in_left + 1, sizeof(WCHAR));
    char *out = (char *)wide;
    iconv_t cd = iconv_open("UTF-16LE", "UTF-8");
    int ok = wide && cd != (iconv_t)-1 && iconv(cd, &in, &in_left, &out, &out_left) != (size_t)-1;
    if (cd != (iconv_t)-1) iconv_close(cd);
    if (!ok) {
        free(wide);
        return NULL;
    }
    return wide;
}

/* Loads page params->ImageWanted of filename. width/height 0 keep the file's size; otherwise the
 * picture is scaled to fit that box (thumbnails). Metafiles are always rendered into a bitmap. */
static GFL_ERROR load(const char *filename, int32_t width, int32_t height, GFL_BITMAP **bitmap,
                     const GFL_LOAD_PARAMS *params, GFL_FILE_INFORMATION *info)
{
    GFL_ERROR err = GFL_NO_ERROR;
    GpImage *image = NULL, *target = NULL;
    int type = 0, bpp = params->ColorModel == GFL_BGR ? 3 : 4;
    uint32_t w = 0, h = 0, frames = 1;
    float xdpi = 0, ydpi = 0;
    GUID raw, dimension;
    BitmapData data;
    struct stat st;

    if (params->ColorModel != GFL_BGR && params->ColorModel != GFL_BGRA) return GFL_ERROR_BAD_PARAMETERS;
    char *path = strdup(filename);
    if (!path) return GFL_ERROR_NO_MEMORY;
    for (char *c = path; *c; c++)
        if (*c == '\\') *c = '/';
    WCHAR *wide = stat(path, &st) == 0 ? to_utf16_path(path) : NULL;
    free(path);
    if (!wide) return GFL_ERROR_FILE_OPEN;
    int status = GdipLoadImageFromFile(wide, &image);
    free(wide);
    if (status != Ok) return GFL_ERROR_UNKNOWN_FORMAT;

    int format = -1;
    GdipGetImageRawFormat(image, &raw);
    pthread_mutex_lock(&lock);
    for (int i = 0; i < format_count; i++)
        if (!memcmp(&format_ids[i], &raw, sizeof raw)) format = i;
    if (info) {
        memset(info, 0, sizeof *info);
        info->FormatIndex = format;
        if (format >= 0) {
            memcpy(info->FormatName, formats[format].Name, sizeof info->FormatName);
            memcpy(info->Description, formats[format].Description, sizeof info->Description);
        }
    }
    pthread_mutex_unlock(&lock);
    if (params->FormatIndex >= 0 && params->FormatIndex != format) { err = GFL_ERROR_UNKNOWN_FORMAT; goto done; }

    uint32_t dimensions = 0;
    if (GdipImageGetFrameDimensionsCount(image, &dimensions) == Ok && dimensions > 0 &&
        GdipImageGetFrameDimensionsList(image, &dimension, 1) == Ok)
        GdipImageGetFrameCount(image, &dimension, &frames);
    if (params->ImageWanted < 0 || (uint32_t)params->ImageWanted >= frames) { err = GFL_ERROR_BAD_PARAMETERS; goto done; }
    if (params->ImageWanted > 0) GdipImageSelectActiveFrame(image, &dimension, (uint32_t)params->ImageWanted);

    GdipGetImageType(image, &type);
    GdipGetImageWidth(image, &w);
    GdipGetImageHeight(image, &h);
    GdipGetImageHorizontalResolution(image, &xdpi);
    GdipGetImageVerticalResolution(image, &ydpi);
    if (info) {
        info->Type = (int16_t)type;    /* libgdiplus' ImageType: 1 bitmap, 2 metafile */
        info->Width = (int32_t)w;
        info->Height = (int32_t)h;
        info->Xdpi = (int16_t)xdpi;
        info->Ydpi = (int16_t)ydpi;
        info->BitsPerComponent = 8;
        info->ComponentsPerPixel = (int16_t)bpp;
        info->NumberOfImages = (int32_t)frames;
        info->FileSize = (int32_t)st.st_size;
        info->ColorModel = params->ColorModel;
    }
    if (!w || !h) { err = GFL_ERROR_BAD_BITMAP; goto done; }

    if (width > 0 && height > 0) {  /* fit into the box, keeping the aspect ratio */
        uint32_t fit_w = (uint32_t)width, fit_h = (uint32_t)((uint64_t)h * (uint32_t)width / w);
        if (fit_h > (uint32_t)height) { fit_h = (uint32_t)height; fit_w = (uint32_t)((uint64_t)w * (uint32_t)height / h); }
        w = fit_w ? fit_w : 1; h = fit_h ? fit_h : 1;
    }
    target = image;
    if (type != ImageTypeBitmap || width > 0) {
        GpGraphics *g = NULL;
        if (GdipCreateBitmapFromScan0((int32_t)w, (int32_t)h, 0, PixelFormat32bppARGB, NULL, &target) != Ok ||
            GdipGetImageGraphicsContext(target, &g) != Ok ||
            GdipDrawImageRectI(g, image, 0, 0, (int32_t)w, (int32_t)h) != Ok) {
            if (g) GdipDeleteGraphics(g);
            if (target && target != image) GdipDisposeImage(target);
            target = NULL;
            err = GFL_ERROR_BAD_BITMAP;
            goto done;
        }
        GdipDeleteGraphics(g);
    }

    GpRect rect = { 0, 0, (int32_t)w, (int32_t)h };
    if (GdipBitmapLockBits(target, &rect, ImageLockModeRead, bpp == 3 ? PixelFormat24bppRGB : PixelFormat32bppARGB, &data) != Ok) {
        err = GFL_ERROR_BAD_BITMAP;
        goto done;
    }
    /* Rows are padded to a multiple of LinePadding bytes. */
    uint32_t padding = params->LinePadding > 1 ? (uint32_t)params->LinePadding : 1;
    uint32_t line = (w * (uint32_t)bpp + padding - 1) / padding * padding;
    GFL_BITMAP *b = calloc(1, sizeof *b);
    uint8_t *pixels = b ? calloc(h, line) : NULL;
    if (!pixels) {
        free(b);
        err = GFL_ERROR_NO_MEMORY;
    } else {
        for (uint32_t y = 0; y < h; y++) {
            uint32_t row = (params->Origin & GFL_BOTTOM) ? h - 1 - y : y;
            memcpy(pixels + (size_t)row * line, (uint8_t *)data.Scan0 + (size_t)y * (size_t)data.Stride, (size_t)w * (size_t)bpp);
        }
        b->Type = bpp == 3 ? GFL_BGR : GFL_BGRA;
        b->Origin = (int16_t)(params->Origin & GFL_BOTTOM);
        b->Width = (int32_t)w;
        b->Height = (int32_t)h;
        b->BytesPerLine = line;
        b->LinePadding = (int16_t)padding;
        b->BitsPerComponent = 8;
        b->ComponentsPerPixel = (uint16_t)bpp;
        b->BytesPerPixel = (uint16_t)bpp;
        b->Xdpi = (uint16_t)xdpi;
        b->Ydpi = (uint16_t)ydpi;
        b->TransparentIndex = -1;
        b->Data = pixels;
        *bitmap = b;
    }
    GdipBitmapUnlockBits(target, &data);

done:
    if (target && target != image) GdipDisposeImage(target);
    GdipDisposeImage(image);
    return err;
}

EXPORT GFL_ERROR gflLoadBitmap(const char *filename, GFL_BITMAP **bitmap, const GFL_LOAD_PARAMS *params, GFL_FILE_INFORMATION *info)
{
    return load(filename, 0, 0, bitmap, params, info);
}

EXPORT GFL_ERROR gflLoadThumbnail(const char *filename, int32_t width, int32_t height, GFL_BITMAP **bitmap,
                                  const GFL_LOAD_PARAMS *params, GFL_FILE_INFORMATION *info)
{
    if (width <= 0 || height <= 0) return GFL_ERROR_BAD_PARAMETERS;
    return load(filename, width, height, bitmap, params, info);
}

/* The stand-in only ever loads BGR/BGRA bitmaps, which the plug-in uses as they are; converting
 * other colour models (grey, palettes) is not stood in for. */
EXPORT GFL_ERROR gflChangeColorDepth(GFL_BITMAP *src, GFL_BITMAP **dst, int32_t mode, int32_t params)
{
    (void)src; (void)dst; (void)mode; (void)params;
    return GFL_ERROR_BAD_PARAMETERS;
}

/* ---- EXIF: libgdiplus gives no EXIF block in GFL's form, so there is none (NULL) ---- */
EXPORT GFL_EXIF_DATA *gflLoadEXIF(const char *filename, int32_t flags)
{
    (void)filename; (void)flags;
    return NULL;
}

EXPORT GFL_EXIF_DATA *gflBitmapGetEXIF(GFL_BITMAP *bitmap, uint32_t flags)
{
    (void)bitmap; (void)flags;
    return NULL;
}

EXPORT void gflFreeEXIF(GFL_EXIF_DATA *exif)
{
    for (uint32_t i = 0; exif && i < exif->NumberOfItems; i++) {
        free(exif->ItemsList[i].Name);
        free(exif->ItemsList[i].Value);
    }
    if (exif) free(exif->ItemsList);
    free(exif);
}

/* ---- frees ---- */
EXPORT void gflMemoryFree(void *ptr)
{
    free(ptr);
}

EXPORT void gflFreeBitmapData(GFL_BITMAP *bitmap)
{
    if (!bitmap) return;
    free(bitmap->Data);
    free(bitmap->ColorMap);
    free(bitmap->Comment);
    bitmap->Data = NULL;
    bitmap->ColorMap = NULL;
    bitmap->Comment = NULL;
}

EXPORT void gflFreeBitmap(GFL_BITMAP *bitmap)
{
    gflFreeBitmapData(bitmap);
    free(bitmap);
}

/* The file information of this stand-in holds no allocated memory. */
EXPORT void gflFreeFileInformation(GFL_FILE_INFORMATION *info)
{
    (void)info;
}
