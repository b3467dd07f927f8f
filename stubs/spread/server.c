/*
 * Stands in for the server that RedundancyChecker watches. It reads ServerName and
 * ApplicationName from RedundancyChecker.ini (current directory, or the path given),
 * joins the group ServerName through the Spread library (libtspd.c, compiled in),
 * answers <perform><cmd>HandShake</cmd>... with a message whose //perform/cmd is
 * "it's a cool app" to the RedChk group, and exits on <cmd>OpenScreen</cmd> with QuitApp.
 * It runs under the process name ApplicationName gives: if its own file has another name,
 * it copies itself beside it under that name and runs the copy.
 * Stop answering: start it with -silent, or send it SIGUSR1 (SIGUSR2 answers again). A silent
 * server acts like a hung one: it still prints what it receives but acts on nothing, QuitApp
 * included. Every message received and every action is printed on stdout.
 * Build: gcc -O2 -o spreadserver server.c libtspd.c
 */
#include <ctype.h>
#include <fcntl.h>
#include <libgen.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

int SP_connect(const char *spread_name, const char *private_name, int priority, int group_membership,
               int *mbox, char *private_group);
int SP_join(int mbox, const char *group);
int SP_disconnect(int mbox);
int SP_multicast(int mbox, int service_type, const char *group, short mess_type, int mess_len, const char *mess);
int SP_poll(int mbox);
int SP_receive(int mbox, int *service_type, char *sender, int max_groups, int *num_groups,
               char *groups, short *mess_type, int *endian_mismatch, int max_mess_len, char *mess);

#define MAX_MESSAGE_LENGTH 140000

static volatile sig_atomic_t silent;

static void on_signal(int s) { silent = s == SIGUSR1; }

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Reads key=value from the ini like Ini.vb: sections and ";" lines skipped, keys without regard
 * to case, the last one counts. */
static int ini_value(const char *path, const char *key, char *out, size_t size)
{
    char line[512], *eq;
    int found = 0;
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    while (fgets(line, sizeof line, f))
        if ((eq = strchr(line, '=')) != NULL) {
            *eq = 0;
            if (!strcasecmp(trim(line), key)) {
                snprintf(out, size, "%s", trim(eq + 1));
                found = 1;
            }
        }
    fclose(f);
    return found;
}

/* Text between <tag> and </tag>, or "" when missing. */
static void element(const char *msg, const char *tag, char *out, size_t size)
{
    char open[32], close[32];
    const char *a, *b;
    snprintf(open, sizeof open, "<%s>", tag);
    snprintf(close, sizeof close, "</%s>", tag);
    out[0] = 0;
    if ((a = strstr(msg, open)) && (b = strstr(a, close)))
        snprintf(out, size, "%.*s", (int)(b - a - strlen(open)), a + strlen(open));
}

/* Whether two files hold the same bytes. */
static int same_file(const char *x, const char *y)
{
    char a[4096], b[4096];
    size_t n = 1, m;
    int same = 0;
    FILE *f = fopen(x, "rb"), *g = fopen(y, "rb");
    while (f && g && !same) {
        n = fread(a, 1, sizeof a, f);
        m = fread(b, 1, sizeof b, g);
        if (n != m || memcmp(a, b, n)) break;
        same = n == 0;
    }
    if (f) fclose(f);
    if (g) fclose(g);
    return same;
}

/* Runs a copy of this program named after ApplicationName, when this one has another name. */
static void take_name(const char *app, char **argv)
{
    char self[4096], copy[4200], tmp[4300], buf[65536], want[256];
    ssize_t n;
    size_t w;
    int in, out;
    for (const char *c = app; *c; c++)
        if (*c == '/' || *c == '\\') app = c + 1;
    /* Mono drops only a lower-case ".exe" from a process name */
    snprintf(want, sizeof want, "%s", app);
    if ((w = strlen(want)) > 4 && !strcasecmp(want + w - 4, ".exe")) strcpy(want + w - 4, ".exe");
    n = readlink("/proc/self/exe", self, sizeof self - 1);
    if (n <= 0 || !*want) return;
    self[n] = 0;
    if (!strcmp(basename(strdup(self)), want)) return;
    snprintf(copy, sizeof copy, "%s/%s", dirname(strdup(self)), want);
    /* a copy already there is run as it is, so copies that run keep their file */
    if (same_file(self, copy)) execv(copy, argv);
    snprintf(tmp, sizeof tmp, "%s.%d", copy, (int)getpid());
    in = open(self, O_RDONLY);
    out = open(tmp, O_WRONLY | O_CREAT | O_TRUNC, 0755);
    while (in >= 0 && out >= 0 && (n = read(in, buf, sizeof buf)) > 0)
        if (write(out, buf, (size_t)n) != n) break;
    if (in >= 0) close(in);
    if (out >= 0) close(out);
    if (rename(tmp, copy) == 0) execv(copy, argv);
    fprintf(stderr, "server: cannot run as %s\n", copy);
    exit(1);
}

int main(int argc, char **argv)
{
    const char *ini = "RedundancyChecker.ini";
    char group[64] = "", app[256] = "", pname[16], pg[40], sender[40], groups[40];
    char cmd[256], param[256];
    static char mess[MAX_MESSAGE_LENGTH + 1];
    int i, mbox = -1, st, ng, em, r;
    short mt;

    for (i = 1; i < argc; i++)
        if (!strcmp(argv[i], "-silent")) silent = 1;
        else ini = argv[i];
    setvbuf(stdout, NULL, _IOLBF, 0);
    if (!ini_value(ini, "ServerName", group, sizeof group) || !group[0]) {
        fprintf(stderr, "server: no ServerName in %s\n", ini);
        return 2;
    }
    if (ini_value(ini, "ApplicationName", app, sizeof app)) take_name(app, argv);
    signal(SIGUSR1, on_signal);
    signal(SIGUSR2, on_signal);
    snprintf(pname, sizeof pname, "srv%d", (int)getpid() % 1000000);

    for (;;) {
        if (mbox < 0) {
            if (SP_connect("4803@localhost", pname, 0, 0, &mbox, pg) != 1) mbox = -1;
            else if (SP_join(mbox, group) != 0) { SP_disconnect(mbox); mbox = -1; }
            if (mbox < 0) {
                sleep(1);
                continue;
            }
            printf("joined %s as %s\n", group, pg);
        }
        r = SP_poll(mbox);
        if (r < 0) { printf("connection lost (%d)\n", r); mbox = -1; continue; }
        if (r == 0) { usleep(20000); continue; }
        memset(mess, 0, sizeof mess);
        r = SP_receive(mbox, &st, sender, 1, &ng, groups, &mt, &em, MAX_MESSAGE_LENGTH, mess);
        if (r < 0) continue;
        printf("received from %s: %s\n", sender, mess);
        if (silent) continue;
        element(mess, "cmd", cmd, sizeof cmd);
        element(mess, "param", param, sizeof param);
        if (!strcmp(cmd, "HandShake")) {
            char reply[600];
            snprintf(reply, sizeof reply, "<perform><cmd>it's a cool app</cmd><param>%s</param></perform>", param);
            SP_multicast(mbox, 32, "RedChk", 0, (int)strlen(reply), reply);
            printf("answered HandShake\n");
        } else if (!strcmp(cmd, "OpenScreen") && strstr(param, "QuitApp")) {
            printf("QuitApp: exiting\n");
            SP_disconnect(mbox);
            return 0;
        }
    }
}
