/*
 * Stand-in for the three ini file (profile) functions of Windows' KERNEL32.DLL that Module1
 * declares, for running the program under Mono on Linux. It is not the Windows library: the
 * ini file is parsed and written by GLib's key files. Values are read and written raw, so a
 * Windows path stays as it is; the file name's backslashes are turned into slashes.
 */
#include <glib.h>
#include <string.h>

static GKeyFile *load(const char *file, gchar **path)
{
    GKeyFile *kf = g_key_file_new();

    *path = g_strdelimit(g_strdup(file), "\\", '/');
    g_key_file_load_from_file(kf, *path, G_KEY_FILE_KEEP_COMMENTS, NULL);
    return kf;
}

static gchar *get(const char *sec, const char *key, const char *file)
{
    gchar *path, *val;
    GKeyFile *kf = load(file, &path);

    val = g_key_file_get_value(kf, sec, key, NULL);
    g_key_file_free(kf);
    g_free(path);
    return val;
}

int GetPrivateProfileString(const char *sec, const char *key, const char *def, char *buf, int size, const char *file)
{
    gchar *val = get(sec, key, file);
    int len = 0;

    if (size > 0) {
        g_strlcpy(buf, val ? val : (def ? def : ""), size);
        len = strlen(buf);
    }
    g_free(val);
    return len;
}

int GetPrivateProfileInt(const char *sec, const char *key, int def, const char *file)
{
    gchar *val = get(sec, key, file);
    int n = val ? (int)g_ascii_strtoll(val, NULL, 10) : def;

    g_free(val);
    return n;
}

int WritePrivateProfileString(const char *sec, const char *key, const char *str, const char *file)
{
    gchar *path;
    GKeyFile *kf = load(file, &path);
    gboolean ok;

    g_key_file_set_value(kf, sec, key, str);
    ok = g_key_file_save_to_file(kf, path, NULL);
    g_key_file_free(kf);
    g_free(path);
    return ok;
}
