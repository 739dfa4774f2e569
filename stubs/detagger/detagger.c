/*
 * Stand-in for detagger.dll (not the real thing), built as libdetagger.so for Mono. It has the four
 * entry points that MIME.HTMLToText declares and converts an HTML file to a text file:
 *   tags are dropped; br always, and p, div, li and tr (opening or closing) when not already at the
 *   start of a line, give a line break (CR LF); runs of white space become one space; the entities
 *   &amp; &lt; &gt; &quot; &apos; &nbsp; &#NNN; &#xHH; are decoded (numbers as UTF-8, the encoding the
 *   program writes and reads the files in); table cells are parted by a space; comments and the content
 *   of script, style and title are dropped.
 * Every function returns 1 on success and 0 on failure; where there is a result argument it gets 0 or
 * the reason: 1 unknown handle, 2 conversion type other than text (7), 3 input not readable,
 * 4 output not writable. Policies are accepted and not kept: the output already is plain text with
 * no hyperlink references, rules or log file, which is what the program asks for.
 * File names may be written with backslashes (the program builds Windows paths); they are read as '/'.
 */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define CT_CONVERT_TO_TEXT 7
#define MAX_HANDLES 64

static int in_use[MAX_HANDLES];

static int valid(int handle)
{
    return handle >= 1 && handle <= MAX_HANDLES && in_use[handle - 1];
}

int CONVERTER_Allocate(void)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if (__sync_bool_compare_and_swap(&in_use[i], 0, 1))
            return i + 1;
    return 0;
}

int CONVERTER_SetPolicyValue_Ptr(int handle, const char *name, const char *value, int *result)
{
    (void)value;
    *result = valid(handle) && name != NULL ? 0 : 1;
    return *result == 0;
}

int CONVERTER_Free(int *handle)
{
    if (!valid(*handle))
        return 0;
    in_use[*handle - 1] = 0;
    *handle = 0;
    return 1;
}

/* Opens a file whose name may use '\' for '/'. */
static FILE *open_file(const char *name, const char *mode)
{
    char *path = name ? strdup(name) : NULL;
    if (path == NULL)
        return NULL;
    for (char *p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    FILE *f = fopen(path, mode);
    free(path);
    return f;
}

/* Reads a whole file; NULL when it can't. */
static char *read_file(const char *name, size_t *length)
{
    char *data = NULL;
    FILE *f = open_file(name, "rb");
    if (f == NULL)
        return NULL;
    if (fseek(f, 0, SEEK_END) == 0) {
        long size = ftell(f);
        if (size >= 0 && (data = malloc((size_t)size + 1)) != NULL) {
            rewind(f);
            *length = fread(data, 1, (size_t)size, f);
            data[*length] = '\0';
        }
    }
    fclose(f);
    return data;
}

struct out {
    FILE *f;
    int at_line_start; /* nothing but the last line break written on this line */
    int space;         /* white space seen and not yet written */
};

static void put_text(struct out *o, const char *s, size_t n)
{
    if (o->space && !o->at_line_start)
        fputc(' ', o->f);
    o->space = 0;
    fwrite(s, 1, n, o->f);
    o->at_line_start = 0;
}

static void put_break(struct out *o, int always)
{
    if (always || !o->at_line_start)
        fputs("\r\n", o->f);
    o->at_line_start = 1;
    o->space = 0;
}

static void put_code_point(struct out *o, unsigned long c)
{
    char u[4];
    size_t n;
    if (c == 0 || c > 0x10FFFF)
        c = '?';
    if (c < 0x80) {
        u[0] = (char)c; n = 1;
    } else if (c < 0x800) {
        u[0] = (char)(0xC0 | (c >> 6)); u[1] = (char)(0x80 | (c & 0x3F)); n = 2;
    } else if (c < 0x10000) {
        u[0] = (char)(0xE0 | (c >> 12)); u[1] = (char)(0x80 | ((c >> 6) & 0x3F));
        u[2] = (char)(0x80 | (c & 0x3F)); n = 3;
    } else {
        u[0] = (char)(0xF0 | (c >> 18)); u[1] = (char)(0x80 | ((c >> 12) & 0x3F));
        u[2] = (char)(0x80 | ((c >> 6) & 0x3F)); u[3] = (char)(0x80 | (c & 0x3F)); n = 4;
    }
    put_text(o, u, n);
}

/* Decodes the entity at s ('&'); returns how many bytes it took, 0 when it is not one it knows. */
static size_t put_entity(struct out *o, const char *s)
{
    static const struct { const char *name; const char *text; } named[] = {
        { "amp;", "&" }, { "lt;", "<" }, { "gt;", ">" }, { "quot;", "\"" }, { "apos;", "'" },
    };
    for (size_t i = 0; i < sizeof named / sizeof named[0]; i++)
        if (strncasecmp(s + 1, named[i].name, strlen(named[i].name)) == 0) {
            put_text(o, named[i].text, 1);
            return 1 + strlen(named[i].name);
        }
    if (strncasecmp(s + 1, "nbsp;", 5) == 0) {
        put_text(o, " ", 1);
        return 6;
    }
    if (s[1] == '#') {
        int hex = s[2] == 'x' || s[2] == 'X';
        char *end;
        const char *digits = s + (hex ? 3 : 2);
        if (!(hex ? isxdigit((unsigned char)*digits) : isdigit((unsigned char)*digits)))
            return 0;
        unsigned long c = strtoul(digits, &end, hex ? 16 : 10);
        if (*end != ';')
            return 0;
        put_code_point(o, c);
        return (size_t)(end + 1 - s);
    }
    return 0;
}

/* The end of the tag starting at s ('<'): the '>' outside quotes, or the end of the text. */
static const char *tag_end(const char *s)
{
    char quote = 0;
    for (s++; *s; s++) {
        if (quote) {
            if (*s == quote)
                quote = 0;
        } else if (*s == '"' || *s == '\'') {
            quote = *s;
        } else if (*s == '>') {
            return s;
        }
    }
    return s;
}

static int tag_is(const char *name, size_t length, const char *wanted)
{
    return length == strlen(wanted) && strncasecmp(name, wanted, length) == 0;
}

static void convert(const char *s, struct out *o)
{
    while (*s) {
        if (s[0] == '<' && strncmp(s, "<!--", 4) == 0) {
            const char *end = strstr(s + 4, "-->");
            s = end ? end + 3 : s + strlen(s);
        } else if (s[0] == '<' && (isalpha((unsigned char)s[1]) || s[1] == '/' || s[1] == '!' || s[1] == '?')) {
            const char *name = s + 1 + (s[1] == '/');
            size_t length = 0;
            while (isalnum((unsigned char)name[length]))
                length++;
            const char *end = tag_end(s);
            s = *end ? end + 1 : end;
            if (tag_is(name, length, "br")) {
                put_break(o, 1);
            } else if (tag_is(name, length, "p") || tag_is(name, length, "div") ||
                       tag_is(name, length, "li") || tag_is(name, length, "tr")) {
                put_break(o, 0);
            } else if (tag_is(name, length, "td") || tag_is(name, length, "th")) {
                o->space = 1;
            } else if (name[-1] != '/' && (tag_is(name, length, "script") || tag_is(name, length, "style") ||
                                           tag_is(name, length, "title"))) {
                /* skip to the matching closing tag */
                const char *close = s;
                while (*close && !(close[0] == '<' && close[1] == '/' &&
                                   strncasecmp(close + 2, name, length) == 0 &&
                                   !isalnum((unsigned char)close[2 + length])))
                    close++;
                s = *close ? tag_end(close) : close;
                if (*s)
                    s++;
            }
        } else if (s[0] == '&') {
            size_t taken = put_entity(o, s);
            if (taken == 0)
                put_text(o, s, 1);
            s += taken ? taken : 1;
        } else if (isspace((unsigned char)s[0])) {
            o->space = 1;
            s++;
        } else {
            size_t n = strcspn(s + 1, "<& \t\r\n\f\v") + 1; /* s[0] may be a '<' that starts no tag */
            put_text(o, s, n);
            s += n;
        }
    }
}

int CONVERTER_DoFileConvert_Ptr(int handle, int type, const char *input, const char *output, int *result)
{
    size_t length;
    char *html;
    struct out o = { NULL, 1, 0 };

    if (!valid(handle)) {
        *result = 1;
    } else if (type != CT_CONVERT_TO_TEXT) {
        *result = 2;
    } else if ((html = read_file(input, &length)) == NULL) {
        *result = 3;
    } else {
        o.f = open_file(output, "wb");
        if (o.f == NULL) {
            *result = 4;
        } else {
            convert(html, &o);
            if (!o.at_line_start)
                fputs("\r\n", o.f);
            *result = fclose(o.f) == 0 ? 0 : 4;
        }
        free(html);
    }
    return *result == 0;
}
