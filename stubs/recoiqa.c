/*
 * Stand-in for recoiqa.dll, the image quality engine, built as librecoiqa.so. A plain engine of
 * its own: it reads an uncompressed packed DIB (1, 8, 24 or 32 bits per pixel) from a handle,
 * which here is a file descriptor, and computes 16 flags (ids 1 to 16) and the measures 100 to
 * 139 from the gray levels of its pixels. Ids 114, 119, 124 and 129 count bands; the four ids
 * after each hold one value per band, at indices 0 to count - 1.
 */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define DARK 128

typedef int band[4]; /* first line, lines, mean gray level, dark pixels per thousand */

struct session {
    int value[140];
    band *bands[4]; /* dark rows, dark columns, blank rows, blank columns */
};

static struct session **sessions;
static int session_count;

static const char *flag_names[17] = { "",
    "Unreadable image", "Too light", "Too dark", "Low contrast", "Blank image",
    "Horizontal streaks", "Vertical streaks", "Low resolution", "No resolution given",
    "Too narrow", "Too wide", "Too short", "Too tall", "More than 8 bits per pixel",
    "Large margins", "Gaps in content" };

static const char *measure_names[40] = {
    "Width (pixels)", "Height (pixels)", "Bits per pixel", "Horizontal resolution (dpi)",
    "Vertical resolution (dpi)", "Mean gray level", "Darkest gray level", "Lightest gray level",
    "Gray level spread", "Dark pixels per thousand", "Top margin", "Bottom margin",
    "Left margin", "Right margin",
    [34] = "Width (hundredths of an inch)", "Height (hundredths of an inch)",
    "Colour table entries", "Compression", "Bytes per row", "Image bytes" };

static const char *band_kinds[4] = { "Dark row", "Dark column", "Blank row", "Blank column" };
static const char *band_items[2][4] = {
    { "first row", "rows", "mean gray level", "dark pixels per thousand" },
    { "first column", "columns", "mean gray level", "dark pixels per thousand" } };

static struct session *find(int session)
{
    return session > 0 && session <= session_count ? sessions[session - 1] : NULL;
}

static void clear(struct session *s)
{
    int k;

    for (k = 0; k < 4; k++)
        free(s->bands[k]);
    memset(s, 0, sizeof *s);
}

int IQA_Init(const char *name, const char *key)
{
    (void)name;
    (void)key;
    sessions = realloc(sessions, (session_count + 1) * sizeof *sessions);
    sessions[session_count] = calloc(1, sizeof **sessions);
    return ++session_count;
}

void IQA_Done(int session)
{
    struct session *s = find(session);

    if (s) {
        clear(s);
        free(s);
        sessions[session - 1] = NULL;
    }
}

static unsigned u32(const unsigned char *p)
{
    return p[0] | p[1] << 8 | p[2] << 16 | (unsigned)p[3] << 24;
}

static int channel(unsigned pixel, unsigned mask)
{
    if (!mask)
        return 0;
    while (!(mask & 1)) {
        mask >>= 1;
        pixel >>= 1;
    }
    return (int)(pixel & mask);
}

/* Runs of lines [lo, hi] that are dark (at least half dark) or blank (no dark pixel), at least
 * min_lines long. Answers their count and stores them in *out. */
static int find_bands(band **out, int lo, int hi, int length, const long *sum, const int *dark,
                      int blank, int min_lines)
{
    int i, first = -1, count = 0;
    band *b = NULL;

    for (i = lo; i <= hi + 1; i++) {
        int in = i <= hi && (blank ? dark[i] == 0 : dark[i] * 2 >= length);
        if (in && first < 0)
            first = i;
        if (!in && first >= 0) {
            int lines = i - first, k;
            long gray = 0, dark_pixels = 0, pixels = (long)lines * length;
            if (lines >= min_lines) {
                for (k = first; k < i; k++) {
                    gray += sum[k];
                    dark_pixels += dark[k];
                }
                b = realloc(b, (count + 1) * sizeof *b);
                b[count][0] = first;
                b[count][1] = lines;
                b[count][2] = (int)((gray + pixels / 2) / pixels);
                b[count][3] = (int)(dark_pixels * 1000 / pixels);
                count++;
            }
            first = -1;
        }
    }
    *out = b;
    return count;
}

static int dpi(int pixels_per_metre)
{
    return (int)lround(pixels_per_metre * 0.0254);
}

static int hundredths(int pixels, int pixels_per_metre)
{
    return pixels_per_metre > 0 ? (int)lround(pixels * 100 / (pixels_per_metre * 0.0254)) : 0;
}

/* Computes the measures of the packed DIB in dib[0..size). Answers 0, or -1 where it is no DIB
 * this engine reads. */
static int measure(struct session *s, const unsigned char *dib, size_t size)
{
    int *v = s->value;
    unsigned header, compression, entries, masks[3] = { 0, 0, 0 };
    int width, height, bits, stride, x, y, first_row, last_row, first_col, last_col, top_down;
    int x_ppm, y_ppm;
    long *row_sum, *col_sum, total = 0, dark_pixels = 0;
    int *row_dark, *col_dark, lightest = 0, darkest = 255;
    double squares = 0;
    size_t offset, pixels;
    const unsigned char *palette;

    if (size < 40 || (header = u32(dib)) < 40 || header > size)
        return -1;
    width = (int)u32(dib + 4);
    height = (int)u32(dib + 8);
    top_down = height < 0;
    bits = dib[14] | dib[15] << 8;
    compression = u32(dib + 16);
    entries = u32(dib + 32);
    if (!entries && bits <= 8)
        entries = 1u << bits;
    x_ppm = (int)u32(dib + 24);
    y_ppm = (int)u32(dib + 28);
    if (width <= 0 || height == 0 || entries > 256
        || (bits != 1 && bits != 8 && bits != 24 && bits != 32)
        || !(compression == 0 || (compression == 3 && bits == 32)))
        return -1;
    offset = header;
    if (compression == 3) {
        if (size < 52)
            return -1;
        for (x = 0; x < 3; x++)
            masks[x] = u32(dib + 40 + 4 * x);
        if (header == 40)
            offset += 12;
    }
    palette = dib + offset;
    offset += entries * 4;
    stride = (int)(((long)width * bits + 31) / 32 * 4);
    if (top_down)
        height = -height;
    if (offset > size || (size - offset) / stride < (size_t)height)
        return -1;

    row_sum = calloc(height, sizeof *row_sum);
    row_dark = calloc(height, sizeof *row_dark);
    col_sum = calloc(width, sizeof *col_sum);
    col_dark = calloc(width, sizeof *col_dark);
    for (y = 0; y < height; y++) {
        /* y counts from the top; rows are stored bottom-up unless the height is negative */
        const unsigned char *row = dib + offset + (size_t)stride * (top_down ? y : height - 1 - y);
        for (x = 0; x < width; x++) {
            const unsigned char *p;
            int gray, index;
            if (bits <= 8) {
                index = bits == 1 ? row[x / 8] >> (7 - x % 8) & 1 : row[x];
                p = palette + 4 * index;
                gray = (unsigned)index < entries ? (p[0] + p[1] + p[2]) / 3 : 0;
            } else if (compression == 3) {
                unsigned pixel = u32(row + x * 4);
                gray = (channel(pixel, masks[0]) + channel(pixel, masks[1])
                        + channel(pixel, masks[2])) / 3;
            } else {
                p = row + x * (bits / 8);
                gray = (p[0] + p[1] + p[2]) / 3;
            }
            row_sum[y] += gray;
            col_sum[x] += gray;
            total += gray;
            squares += (double)gray * gray;
            if (gray < darkest)
                darkest = gray;
            if (gray > lightest)
                lightest = gray;
            if (gray < DARK) {
                row_dark[y]++;
                col_dark[x]++;
                dark_pixels++;
            }
        }
    }

    pixels = (size_t)width * height;
    for (first_row = 0; first_row < height && !row_dark[first_row]; first_row++);
    for (last_row = height - 1; last_row >= 0 && !row_dark[last_row]; last_row--);
    for (first_col = 0; first_col < width && !col_dark[first_col]; first_col++);
    for (last_col = width - 1; last_col >= 0 && !col_dark[last_col]; last_col--);

    v[100] = width;
    v[101] = height;
    v[102] = bits;
    v[103] = dpi(x_ppm);
    v[104] = dpi(y_ppm);
    v[105] = (int)((total + (long)pixels / 2) / (long)pixels);
    v[106] = darkest;
    v[107] = lightest;
    v[108] = (int)lround(sqrt(fmax(0, squares / pixels - (double)total / pixels * total / pixels)));
    v[109] = (int)(dark_pixels * 1000 / (long)pixels);
    v[110] = first_row;
    v[111] = height - 1 - last_row;
    v[112] = first_col;
    v[113] = width - 1 - last_col;
    v[114] = find_bands(&s->bands[0], 0, height - 1, width, row_sum, row_dark, 0, 1);
    v[119] = find_bands(&s->bands[1], 0, width - 1, height, col_sum, col_dark, 0, 1);
    v[124] = find_bands(&s->bands[2], first_row, last_row, width, row_sum, row_dark, 1,
                        (height + 9) / 10);
    v[129] = find_bands(&s->bands[3], first_col, last_col, height, col_sum, col_dark, 1,
                        (width + 9) / 10);
    v[134] = hundredths(width, x_ppm);
    v[135] = hundredths(height, y_ppm);
    v[136] = (int)entries;
    v[137] = (int)compression;
    v[138] = stride;
    v[139] = (int)size;

    v[2] = v[105] > 200;
    v[3] = v[105] < 60;
    v[4] = v[108] < 20;
    v[5] = dark_pixels == 0;
    v[6] = v[114] > 0;
    v[7] = v[119] > 0;
    v[8] = v[103] < 100 || v[104] < 100;
    v[9] = x_ppm <= 0 || y_ppm <= 0;
    v[10] = !v[9] && v[134] < 500;
    v[11] = !v[9] && v[134] > 1000;
    v[12] = !v[9] && v[135] < 200;
    v[13] = !v[9] && v[135] > 500;
    v[14] = bits > 8;
    v[15] = (v[110] + v[111]) * 2 > height || (v[112] + v[113]) * 2 > width;
    v[16] = v[124] > 0 || v[129] > 0;

    free(row_sum);
    free(row_dark);
    free(col_sum);
    free(col_dark);
    return 0;
}

int IQA_Execute(int session, int front, int back, const char *file)
{
    struct session *s = find(session);
    unsigned char *dib = NULL;
    size_t size = 0, room = 0;
    ssize_t n = 1;
    int result;

    (void)back;
    (void)file;
    if (!s)
        return -1;
    clear(s);
    while (front > 0 && n > 0) {
        if (size == room)
            dib = realloc(dib, room = room ? room * 2 : 65536);
        n = read(front, dib + size, room - size);
        if (n > 0)
            size += n;
    }
    result = measure(s, dib, size);
    if (result) {
        clear(s);
        s->value[1] = 1;
    }
    free(dib);
    return result;
}

/* The band list and item (0 to 3) of id, or -1 where id is no band item. */
static int band_item(int id, int *list)
{
    if (id < 115 || id > 133 || (id - 114) % 5 == 0)
        return -1;
    *list = (id - 114) / 5;
    return (id - 114) % 5 - 1;
}

static int measured(struct session *s, int id, int index)
{
    int list;

    if (!s || index < 0 || !((id >= 1 && id <= 16) || (id >= 100 && id <= 139)))
        return 0;
    if (band_item(id, &list) < 0)
        return index == 0;
    return index < s->value[114 + 5 * list];
}

int IQA_GetMeasure(int session, int id, int index)
{
    struct session *s = find(session);
    int list, item;

    if (!measured(s, id, index))
        return 0;
    item = band_item(id, &list);
    return item < 0 ? s->value[id] : s->bands[list][index][item];
}

int IQA_GetMeasureName(int session, int id, int index, char *buffer)
{
    int list, item;

    buffer[0] = 0;
    if (!measured(find(session), id, index))
        return 0;
    item = band_item(id, &list);
    if (id <= 16)
        strcpy(buffer, flag_names[id]);
    else if (item >= 0)
        sprintf(buffer, "%s band %d %s", band_kinds[list], index + 1, band_items[list % 2][item]);
    else if (id >= 114 && id < 134)
        sprintf(buffer, "%s bands", band_kinds[(id - 114) / 5]);
    else
        strcpy(buffer, measure_names[id - 100]);
    return (int)strlen(buffer);
}
