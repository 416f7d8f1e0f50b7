/* Stand-in for the 3DSTATE8 engine, a Windows 3D renderer DLL that is not on this machine.
   It draws nothing: it keeps the scene in memory and prints each rendered frame as text.
   Only the functions that md3_console declares. Handle 0 means failure or none. */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define SAY(...) (printf(__VA_ARGS__), fflush(stdout))
#define ROOM 4096

enum { OBJ = 1, BMP, ANIM, SEQ, CAM, FONT, LAYER, LIGHT };
typedef struct {
    int kind, enabled, first, num, frame;
    char name[256];
    unsigned anim, seq, bmp, parent, next; /* anim: first sequence in seq; a sequence: the one after it in next */
    double z, at[3], to[3];
} entity;
static entity e[ROOM];
static unsigned count, frames;

static entity *get(unsigned h, int kind) { return h && h <= count && e[h - 1].kind == kind ? &e[h - 1] : NULL; }

static unsigned make(int kind, const char *name)
{
    if (count == ROOM) { SAY("engine: out of room\n"); exit(1); }
    memset(&e[count], 0, sizeof e[count]);
    e[count].kind = kind;
    e[count].enabled = 1;
    snprintf(e[count].name, sizeof e[count].name, "%s", name);
    return ++count;
}

static const char *name_of(unsigned h) { return h && h <= count ? e[h - 1].name : "-"; }

/* Opens a file given in Windows form, reading \ as /; path gets the name used. */
static FILE *open_file(const char *file, char *path)
{
    int n = 0;
    for (; *file && n < 255; file++)
        if (*file != '\\') path[n++] = *file;
        else if (n == 0 || path[n - 1] != '/') path[n++] = '/';
    path[n] = 0;
    FILE *f = fopen(path, "r");
    if (!f) SAY("cannot open %s\n", path);
    return f;
}

static unsigned load(int kind, const char *file)
{
    char path[256];
    FILE *f = open_file(file, path);
    if (!f) return 0;
    fclose(f);
    return make(kind, path);
}

unsigned STATE_bitmap_load(const char *file, int transparent_index) { return load(BMP, file); }
unsigned STATE_object_create_from_file(const char *file) { return load(OBJ, file); }

/* The sequences are the cfg lines "first count looping fps // NAME" whose NAME starts with
   token or BOTH_, named without that prefix, in file order. */
unsigned STATE_object_md3_create_from_file(const char *file, const char *cfg, const char *token)
{
    char path[256], line[512], name[256];
    unsigned obj, anim, last = 0;
    FILE *f = open_file(cfg, path);
    if (!f) return 0;
    if (!(obj = load(OBJ, file))) { fclose(f); return 0; }
    anim = e[obj - 1].anim = make(ANIM, path);
    while (fgets(line, sizeof line, f)) {
        int first, num;
        char *s = strstr(line, "//");
        if (!s || sscanf(line, "%d %d", &first, &num) != 2 || sscanf(s + 2, "%255s", name) != 1) continue;
        size_t skip = !strncmp(name, token, strlen(token)) ? strlen(token) : !strncmp(name, "BOTH_", 5) ? 5 : 0;
        if (!skip) continue;
        unsigned q = make(SEQ, name + skip);
        *(last ? &e[last - 1].next : &e[anim - 1].seq) = q;
        e[q - 1].first = e[q - 1].frame = first;
        e[q - 1].num = num;
        last = q;
    }
    fclose(f);
    return obj;
}

void STATE_object_md3_connect_models_automatic(unsigned parent, unsigned child)
{
    entity *c = get(child, OBJ);
    if (c && get(parent, OBJ)) c->parent = parent;
}

void STATE_object_set_bitmap(unsigned obj, unsigned bmp, int flags)
{
    entity *o = get(obj, OBJ);
    if (o && get(bmp, BMP)) o->bmp = bmp;
}

void STATE_engine_maximize_default_rendering_window(void) { SAY("window maximized\n"); }
void STATE_engine_set_background_color(int red, int green, int blue) { SAY("background %d %d %d\n", red, green, blue); }
void STATE_engine_show_frames_per_second_rate(int yes_no_flag) { SAY("frames per second %s\n", yes_no_flag ? "shown" : "hidden"); }

unsigned STATE_camera_get_default_camera(void)
{
    static unsigned cam;
    return cam ? cam : (cam = make(CAM, "default camera"));
}

void STATE_camera_set_location(unsigned cam, double x, double y, double z)
{
    entity *c = get(cam, CAM);
    if (c) c->at[0] = x, c->at[1] = y, c->at[2] = z;
}

void STATE_camera_point_at(unsigned cam, double x, double y, double z)
{
    entity *c = get(cam, CAM);
    if (c) c->to[0] = x, c->to[1] = y, c->to[2] = z;
}

/* Moves the camera x units along its viewing direction. */
void STATE_camera_move(unsigned cam, int space_flag, double x, double y, double z)
{
    entity *c = get(cam, CAM);
    if (!c) return;
    double d[3], len = 0;
    for (int i = 0; i < 3; i++) d[i] = c->to[i] - c->at[i], len += d[i] * d[i];
    if ((len = sqrt(len)) == 0) return;
    for (int i = 0; i < 3; i++) c->at[i] += d[i] / len * x, c->to[i] += d[i] / len * x;
}

void STATE_layer_create(int left, int top, int right, int bottom, unsigned bmp, int flags)
{
    if (!get(bmp, BMP)) return;
    make(LAYER, name_of(bmp));
    SAY("layer %s at %d,%d %d,%d\n", name_of(bmp), left, top, right, bottom);
}

unsigned STATE_light2_create_directional_light(const char *name, double *direction)
{
    SAY("directional light %s %g %g %g\n", name, direction[0], direction[1], direction[2]);
    return make(LIGHT, name);
}

void STATE_engine_render(unsigned window, unsigned cam)
{
    entity *c = get(cam, CAM);
    if (!c) return;
    SAY("frame %u camera %.1f %.1f %.1f\n", ++frames, c->at[0], c->at[1], c->at[2]);
    for (unsigned h = 1; h <= count; h++) {
        entity *o = get(h, OBJ), *s;
        if (!o) continue;
        if ((s = get(o->seq, SEQ)) && s->num > 0) s->frame = s->first + (s->frame - s->first + 1) % s->num;
        SAY("  %s on %s bitmap %s z %.1f %s sequence %s\n", o->name, name_of(o->parent), name_of(o->bmp),
            o->z, o->enabled ? "enabled" : "disabled", name_of(o->seq));
    }
}

void STATE_object_rotate_z(unsigned obj, double degrees, int space_flag)
{
    entity *o = get(obj, OBJ);
    if (o) o->z += degrees;
}

int STATE_object_is_enabled(unsigned obj)
{
    entity *o = get(obj, OBJ);
    return o ? o->enabled : 0;
}

void STATE_object_disable(unsigned obj) { if (get(obj, OBJ)) e[obj - 1].enabled = 0; }
void STATE_object_enable(unsigned obj) { if (get(obj, OBJ)) e[obj - 1].enabled = 1; }

unsigned STATE_object_get_3D_animation(unsigned obj)
{
    entity *o = get(obj, OBJ);
    return o ? o->anim : 0;
}

void STATE_entity_get_name(unsigned entity_handle, char *name, int buffer_size)
{
    if (entity_handle && entity_handle <= count && buffer_size > 0) snprintf(name, buffer_size, "%s", e[entity_handle - 1].name);
}

unsigned STATE_3D_sequence_get_first(unsigned anim)
{
    entity *a = get(anim, ANIM);
    return a ? a->seq : 0;
}

unsigned STATE_3D_sequence_get_next(unsigned seq)
{
    entity *s = get(seq, SEQ);
    return s ? s->next : 0;
}

unsigned STATE_3D_sequence_get_using_name(unsigned anim, const char *name)
{
    unsigned q = STATE_3D_sequence_get_first(anim);
    while (q && strcmp(e[q - 1].name, name)) q = e[q - 1].next;
    return q;
}

void STATE_object_set_3D_sequence(unsigned obj, unsigned seq, int transition_period)
{
    entity *o = get(obj, OBJ), *s = get(seq, SEQ);
    if (!o || !s) return;
    o->seq = seq;
    s->frame = s->first;
}

unsigned STATE_object_get_3D_sequence(unsigned obj)
{
    entity *o = get(obj, OBJ);
    return o ? o->seq : 0;
}

double STATE_3D_sequence_get_current_frame(unsigned seq)
{
    entity *s = get(seq, SEQ);
    return s ? s->frame : 0;
}

/* A font of the same name and size is made once and handed out again. */
unsigned STATE_font_create(const char *name, int size, int flags)
{
    for (unsigned h = 1; h <= count; h++)
        if (e[h - 1].kind == FONT && e[h - 1].num == size && !strcmp(e[h - 1].name, name)) return h;
    unsigned h = make(FONT, name);
    e[h - 1].num = size;
    return h;
}

void STATE_font_write_text(unsigned font, const char *text, int x, int y, int red, int green, int blue,
                           int transparency, int first_char, int last_char)
{
    if (get(font, FONT)) SAY("text \"%s\" at %d,%d\n", text, x, y);
}

void STATE_engine_close(void) { SAY("engine closed\n"); }

int STATE_engine_register_license(char *declaration_text, char *full_name, char *password, char *company,
                                  char *product_name, double registration_number1, double registration_number2)
{
    SAY("licence refused\n");
    return 0;
}
