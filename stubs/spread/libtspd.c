/*
 * Stands in for libtspd.dll, the Spread toolkit client library that RedundancyChecker
 * declares in WELDAVIKSpread.vb (SP_connect, SP_join, SP_leave, SP_disconnect,
 * SP_multicast, SP_poll, SP_receive). It talks to the stand-in daemon (spread.c) over
 * TCP with the framing of spread_protocol.h.
 * A mailbox is the session's socket descriptor.
 * Build: gcc -shared -fPIC -O2 -o libtspd.so libtspd.c
 */
#include <errno.h>
#include <netdb.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/socket.h>
#include <unistd.h>

#include "spread_protocol.h"

#define ILLEGAL_SPREAD (-1)
#define COULD_NOT_CONNECT (-2)
#define CONNECTION_CLOSED (-8)
#define ILLEGAL_SESSION (-11)
#define ILLEGAL_MESSAGE (-13)
#define ILLEGAL_GROUP (-14)
#define BUFFER_TOO_SHORT (-15)
#define GROUPS_TOO_SHORT (-16)

#define MAX_SESSIONS 4096
static char live[MAX_SESSIONS];

static int valid(int mbox) { return mbox >= 0 && mbox < MAX_SESSIONS && live[mbox]; }

static void kill_session(int mbox) { live[mbox] = 0; close(mbox); }

static int recv_all(int fd, void *p, size_t n)
{
    char *c = p;
    while (n > 0) {
        ssize_t k = recv(fd, c, n, 0);
        if (k < 0 && errno == EINTR) continue;
        if (k <= 0) return -1;
        c += k; n -= (size_t)k;
    }
    return 0;
}

/* One frame goes out in one call, so a join is never held back behind its own header. */
static int send_frame(int fd, int type, const void *a, size_t alen, const void *b, size_t blen)
{
    struct frame f = { type, (int32_t)(alen + blen) };
    struct iovec v[3] = { { &f, sizeof f }, { (void *)a, alen }, { (void *)b, blen } };
    struct msghdr m = { 0 };
    size_t left = sizeof f + alen + blen;
    m.msg_iov = v; m.msg_iovlen = 3;
    while (left > 0) {
        ssize_t k = sendmsg(fd, &m, MSG_NOSIGNAL);
        if (k < 0 && errno == EINTR) continue;
        if (k <= 0) return -1;
        left -= (size_t)k;
        while (m.msg_iovlen && (size_t)k >= m.msg_iov->iov_len) { k -= (ssize_t)m.msg_iov->iov_len; m.msg_iov++; m.msg_iovlen--; }
        if (m.msg_iovlen) { m.msg_iov->iov_base = (char *)m.msg_iov->iov_base + k; m.msg_iov->iov_len -= (size_t)k; }
    }
    return 0;
}

static int group_ok(const char *group) { return group && group[0] && strlen(group) < MAX_GROUP_NAME; }

/* spread_name is "port@host", or "port" for this machine. */
int SP_connect(const char *spread_name, const char *private_name, int priority, int group_membership,
               int *mbox, char *private_group)
{
    char host[256] = "127.0.0.1", port[16], name[MAX_PRIVATE_NAME + 1];
    const char *at = spread_name ? strchr(spread_name, '@') : NULL;
    size_t plen = at ? (size_t)(at - spread_name) : (spread_name ? strlen(spread_name) : 0);
    struct addrinfo hints = { 0 }, *ai;
    struct frame f;
    int32_t result;
    int fd;
    (void)priority; (void)group_membership;

    if (plen == 0 || plen >= sizeof port || strspn(spread_name, "0123456789") != plen) return ILLEGAL_SPREAD;
    memcpy(port, spread_name, plen); port[plen] = 0;
    if (at && at[1]) snprintf(host, sizeof host, "%s", at + 1);
    hints.ai_family = AF_INET; hints.ai_socktype = SOCK_STREAM;
    if (getaddrinfo(host, port, &hints, &ai) != 0) return ILLEGAL_SPREAD;
    fd = socket(AF_INET, SOCK_STREAM, 0);
    if (fd < 0 || connect(fd, ai->ai_addr, ai->ai_addrlen) != 0 || fd >= MAX_SESSIONS) {
        freeaddrinfo(ai);
        if (fd >= 0) close(fd);
        return COULD_NOT_CONNECT;
    }
    freeaddrinfo(ai);
    setsockopt(fd, IPPROTO_TCP, TCP_NODELAY, &(int){ 1 }, sizeof(int));

    /* longer private names are cut to MAX_PRIVATE_NAME */
    snprintf(name, sizeof name, "%s", private_name ? private_name : "");
    if (send_frame(fd, T_CONNECT, name, strlen(name), NULL, 0) || recv_all(fd, &f, sizeof f)
        || f.type != T_ACCEPT || f.len != (int32_t)(sizeof result + MAX_GROUP_NAME)
        || recv_all(fd, &result, sizeof result)) {
        close(fd);
        return CONNECTION_CLOSED;
    }
    char pg[MAX_GROUP_NAME];
    if (recv_all(fd, pg, sizeof pg)) { close(fd); return CONNECTION_CLOSED; }
    if (result != ACCEPT_SESSION) { close(fd); return result; }
    pg[MAX_GROUP_NAME - 1] = 0;
    if (private_group) strcpy(private_group, pg);
    live[fd] = 1;
    *mbox = fd;
    return ACCEPT_SESSION;
}

static int group_request(int mbox, int type, const char *group)
{
    if (!valid(mbox)) return ILLEGAL_SESSION;
    if (!group_ok(group)) return ILLEGAL_GROUP;
    if (send_frame(mbox, type, group, strlen(group), NULL, 0)) { kill_session(mbox); return CONNECTION_CLOSED; }
    return 0;
}

int SP_join(int mbox, const char *group) { return group_request(mbox, T_JOIN, group); }

int SP_leave(int mbox, const char *group) { return group_request(mbox, T_LEAVE, group); }

int SP_disconnect(int mbox)
{
    if (!valid(mbox)) return ILLEGAL_SESSION;
    kill_session(mbox);
    return 0;
}

/* Returns the number of bytes sent; the daemon hands the message to every member of group. */
int SP_multicast(int mbox, int service_type, const char *group, short mess_type, int mess_len, const char *mess)
{
    struct mhead h;
    size_t n;
    if (!valid(mbox)) return ILLEGAL_SESSION;
    if (!group_ok(group)) return ILLEGAL_GROUP;
    if (mess_len < 0 || (mess_len > 0 && !mess)) return ILLEGAL_MESSAGE;
    /* mess arrives as a C string, so nothing past its end is sent */
    n = mess ? strnlen(mess, (size_t)mess_len) : 0;
    memset(&h, 0, sizeof h);
    h.service_type = service_type;
    h.mess_type = mess_type;
    strcpy(h.group, group);
    if (send_frame(mbox, T_MCAST, &h, sizeof h, mess, n)) { kill_session(mbox); return CONNECTION_CLOSED; }
    return (int)n;
}

/* Bytes waiting on the mailbox: 0 when none, CONNECTION_CLOSED once the daemon has gone. */
int SP_poll(int mbox)
{
    struct pollfd p = { mbox, POLLIN, 0 };
    int n = 0;
    if (!valid(mbox)) return ILLEGAL_SESSION;
    if (poll(&p, 1, 0) < 0 || ioctl(mbox, FIONREAD, &n) < 0) { kill_session(mbox); return CONNECTION_CLOSED; }
    if (n > 0) return n;
    if (p.revents) { kill_session(mbox); return CONNECTION_CLOSED; }
    return 0;
}

/* Blocks for the next message. At most one group name (the message's target) is written to
 * groups, and at most MAX_GROUP_NAME bytes to sender and to that group name. */
int SP_receive(int mbox, int *service_type, char *sender, int max_groups, int *num_groups,
               char *groups, short *mess_type, int *endian_mismatch, int max_mess_len, char *mess)
{
    struct frame f;
    struct mhead h;
    char *body;
    int len;
    if (!valid(mbox)) return ILLEGAL_SESSION;
    if (recv_all(mbox, &f, sizeof f) || f.type != T_MSG || f.len < (int32_t)sizeof h
        || recv_all(mbox, &h, sizeof h)) {
        kill_session(mbox);
        return CONNECTION_CLOSED;
    }
    len = f.len - (int)sizeof h;
    body = malloc(len ? (size_t)len : 1);
    if (!body || recv_all(mbox, body, (size_t)len)) { free(body); kill_session(mbox); return CONNECTION_CLOSED; }
    h.group[MAX_GROUP_NAME - 1] = h.sender[MAX_GROUP_NAME - 1] = 0;
    if (service_type) *service_type = h.service_type;
    if (sender) strcpy(sender, h.sender);
    if (mess_type) *mess_type = h.mess_type;
    if (endian_mismatch) *endian_mismatch = 0;
    if (max_groups < 1) {
        if (num_groups) *num_groups = -1;
        free(body);
        return GROUPS_TOO_SHORT;
    }
    if (num_groups) *num_groups = 1;
    if (groups) strcpy(groups, h.group);
    if (len > max_mess_len) {
        if (endian_mismatch) *endian_mismatch = -len;
        free(body);
        return BUFFER_TOO_SHORT;
    }
    if (len) memcpy(mess, body, (size_t)len);
    free(body);
    return len;
}
