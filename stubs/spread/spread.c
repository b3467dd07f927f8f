/*
 * Stands in for the Spread daemon (spread.exe) that RedundancyChecker's BootSpread starts
 * and that libtspd (libtspd.c) connects to: listens on 127.0.0.1:4803 (or the port given as
 * its only argument), names each session, keeps the groups each session joined, and hands
 * every multicast to all sessions that joined its group, the sender's private group name
 * filled in. A session that does not take its messages is dropped.
 * Build it as spread.exe: Mono (Process.GetProcessesByName) names a native process by its
 * file name less ".exe", so it runs under the process name "spread".
 * Build: gcc -O2 -o spread.exe spread.c
 */
#include <errno.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <poll.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/socket.h>
#include <unistd.h>

#include "spread_protocol.h"

#define MAX_CLIENTS 256
#define MAX_GROUPS 16
#define MAX_FRAME (1 << 20)
#define REJECT_NOT_UNIQUE (-6)

struct client {
    int fd, named, drop, ngroups;
    char pg[MAX_GROUP_NAME];
    char groups[MAX_GROUPS][MAX_GROUP_NAME];
    char *buf;
    size_t have;
};

static struct client cl[MAX_CLIENTS];
static int ncl;

static int send_frame(struct client *c, int type, const void *a, size_t alen, const void *b, size_t blen)
{
    struct frame f = { type, (int32_t)(alen + blen) };
    struct iovec v[3] = { { &f, sizeof f }, { (void *)a, alen }, { (void *)b, blen } };
    struct msghdr m = { 0 };
    m.msg_iov = v; m.msg_iovlen = 3;
    if (sendmsg(c->fd, &m, MSG_DONTWAIT | MSG_NOSIGNAL) != (ssize_t)(sizeof f + alen + blen)) c->drop = 1;
    return c->drop ? -1 : 0;
}

static int member(struct client *c, const char *g)
{
    for (int i = 0; i < c->ngroups; i++)
        if (!strcmp(c->groups[i], g)) return i;
    return -1;
}

static void copy_name(char *dst, const char *src, int len, int max)
{
    if (len > max - 1) len = max - 1;
    memcpy(dst, src, (size_t)len);
    dst[len] = 0;
}

static void handle(struct client *c, int type, char *body, int len)
{
    char name[MAX_GROUP_NAME];
    int i;
    switch (type) {
    case T_CONNECT: {
        int32_t result = ACCEPT_SESSION;
        char reply[sizeof result + MAX_GROUP_NAME] = { 0 }, pn[MAX_PRIVATE_NAME + 1];
        copy_name(pn, body, len, sizeof pn);
        snprintf(c->pg, sizeof c->pg, "#%s#spread", pn);
        for (i = 0; i < ncl; i++)
            if (&cl[i] != c && cl[i].named && !cl[i].drop && !strcmp(cl[i].pg, c->pg)) result = REJECT_NOT_UNIQUE;
        memcpy(reply, &result, sizeof result);
        memcpy(reply + sizeof result, c->pg, sizeof c->pg);
        send_frame(c, T_ACCEPT, reply, sizeof reply, NULL, 0);
        if (result == ACCEPT_SESSION) c->named = 1; else c->drop = 1;
        break;
    }
    case T_JOIN:
        copy_name(name, body, len, MAX_GROUP_NAME);
        if (member(c, name) < 0 && c->ngroups < MAX_GROUPS) strcpy(c->groups[c->ngroups++], name);
        break;
    case T_LEAVE:
        copy_name(name, body, len, MAX_GROUP_NAME);
        if ((i = member(c, name)) >= 0) memcpy(c->groups[i], c->groups[--c->ngroups], MAX_GROUP_NAME);
        break;
    case T_MCAST: {
        struct mhead h;
        if (len < (int)sizeof h) { c->drop = 1; break; }
        memcpy(&h, body, sizeof h);
        h.group[MAX_GROUP_NAME - 1] = 0;
        memcpy(h.sender, c->pg, sizeof h.sender);
        for (i = 0; i < ncl; i++)
            if (!cl[i].drop && member(&cl[i], h.group) >= 0)
                send_frame(&cl[i], T_MSG, &h, sizeof h, body + sizeof h, (size_t)len - sizeof h);
        break;
    }
    default:
        c->drop = 1;
    }
}

/* Reads what is waiting and handles every complete frame. */
static void readable(struct client *c)
{
    struct frame f;
    char *nb = realloc(c->buf, c->have + 65536);
    ssize_t k;
    if (!nb) { c->drop = 1; return; }
    c->buf = nb;
    k = recv(c->fd, c->buf + c->have, 65536, 0);
    if (k <= 0) { if (k == 0 || errno != EINTR) c->drop = 1; return; }
    c->have += (size_t)k;
    while (!c->drop && c->have >= sizeof f) {
        memcpy(&f, c->buf, sizeof f);
        if (f.len < 0 || f.len > MAX_FRAME || (!c->named && f.type != T_CONNECT)) { c->drop = 1; break; }
        if (c->have < sizeof f + (size_t)f.len) break;
        handle(c, f.type, c->buf + sizeof f, f.len);
        c->have -= sizeof f + (size_t)f.len;
        memmove(c->buf, c->buf + sizeof f + f.len, c->have);
    }
}

int main(int argc, char **argv)
{
    int port = argc > 1 ? atoi(argv[1]) : 4803, one = 1, ls;
    struct sockaddr_in a = { 0 };
    struct pollfd p[MAX_CLIENTS + 1];

    signal(SIGPIPE, SIG_IGN);
    a.sin_family = AF_INET;
    a.sin_port = htons((uint16_t)port);
    a.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
    ls = socket(AF_INET, SOCK_STREAM, 0);
    setsockopt(ls, SOL_SOCKET, SO_REUSEADDR, &one, sizeof one);
    if (ls < 0 || bind(ls, (struct sockaddr *)&a, sizeof a) || listen(ls, 64)) {
        fprintf(stderr, "spread: cannot listen on 127.0.0.1:%d: %s\n", port, strerror(errno));
        return 1;
    }
    printf("spread: listening on 127.0.0.1:%d\n", port);
    fflush(stdout);
    for (;;) {
        int i;
        p[0].fd = ls; p[0].events = POLLIN;
        for (i = 0; i < ncl; i++) { p[i + 1].fd = cl[i].fd; p[i + 1].events = POLLIN; }
        if (poll(p, (nfds_t)ncl + 1, -1) < 0) continue;
        for (i = 0; i < ncl; i++)
            if (p[i + 1].revents) readable(&cl[i]);
        for (i = 0; i < ncl; i++)
            if (cl[i].drop) {
                close(cl[i].fd);
                free(cl[i].buf);
                cl[i--] = cl[--ncl];
            }
        if (p[0].revents & POLLIN) {
            int fd = accept(ls, NULL, NULL);
            if (fd >= 0 && ncl == MAX_CLIENTS) close(fd);
            else if (fd >= 0) {
                setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
                memset(&cl[ncl], 0, sizeof cl[0]);
                cl[ncl++].fd = fd;
            }
        }
    }
}
