# Stands in for SQL Server's T-SQL parser: splits a batch into statements and rewrites the
# T-SQL that evraTor (and its schema and sample scripts) send into SQLite's dialect.
# Rewritten: [bracketed] names, SELECT TOP n (-> LIMIT n), N'..' literals, date literals
# 'yyyyMMdd HH:mm:ss' (stored as 'yyyy-MM-dd HH:mm:ss.fff' so that ordering, comparison and
# read-back work), and in CREATE TABLE: int IDENTITY(1,1), CLUSTERED, case-insensitive text.
import re

TOKEN = re.compile(r"""
    (?P<ws>\s+|--[^\n]*|/\*.*?\*/)
  | (?P<str>[Nn]?'(?:[^']|'')*')
  | (?P<qid>\[[^\]]*\]|"[^"]*")
  | (?P<num>\d+(?:\.\d+)?)
  | (?P<param>@\w+)
  | (?P<word>[A-Za-z_#][\w$#]*)
  | (?P<op><>|<=|>=|!=|\S)
""", re.X | re.S)

SET_OPTIONS = {'NOCOUNT', 'FMTONLY', 'NO_BROWSETABLE', 'ANSI_NULLS', 'QUOTED_IDENTIFIER',
               'XACT_ABORT', 'ARITHABORT', 'TEXTSIZE', 'DATEFORMAT', 'ROWCOUNT'}
STARTERS = {'SELECT', 'UPDATE', 'INSERT', 'DELETE', 'CREATE', 'DROP', 'ALTER'}
TEXT_TYPES = {'NVARCHAR', 'VARCHAR', 'NCHAR', 'CHAR', 'NTEXT', 'TEXT'}
DATE_LIT = re.compile(r"^'(\d{4})(?:-?(\d{2})-?(\d{2})[ T](\d{2}):(\d{2})(?::(\d{2})(?:\.(\d{1,3}))?)?|-(\d{2})-(\d{2}))'$")


class Tok:
    def __init__(self, kind, text):
        self.kind, self.text = kind, text
        self.up = text.upper() if kind == 'word' else text

    def __repr__(self):
        return self.text


def tokenize(sql):
    out = []
    for m in TOKEN.finditer(sql):
        if m.lastgroup != 'ws':
            out.append(Tok(m.lastgroup, m.group()))
    return out


def split(sql):
    """Splits a batch into statements (lists of tokens): at ';' and where a new statement
    starts without one, as in 'SET NOCOUNT OFF update ...'."""
    stmts, cur, depth = [], [], 0
    toks = tokenize(sql)
    for i, t in enumerate(toks):
        if t.text == ';' and depth == 0:
            if cur:
                stmts.append(cur)
            cur = []
            continue
        if cur and depth == 0 and t.kind == 'word':
            first = cur[0].up
            nxt = toks[i + 1].up if i + 1 < len(toks) else ''
            new = False
            if t.up == 'SET' and nxt in SET_OPTIONS:
                new = True
            elif first == 'CREATE':
                new = t.up in ('CREATE', 'DROP', 'ALTER', 'INSERT')
            elif t.up in STARTERS:
                new = not (t.up == 'SELECT' and (first == 'INSERT' or cur[-1].up in ('UNION', 'ALL', 'EXCEPT', 'INTERSECT')))
            if new:
                stmts.append(cur)
                cur = []
        if t.text == '(':
            depth += 1
        elif t.text == ')':
            depth -= 1
        cur.append(t)
    if cur:
        stmts.append(cur)
    return stmts


def date_text(y, mo, d, h='00', mi='00', s='00', frac=None):
    ms = (frac or '0').ljust(3, '0')
    return '%s-%s-%s %s:%s:%s.%s' % (y, mo, d, h or '00', mi or '00', s or '00', ms)


def rewrite(toks):
    """Returns the SQLite text of one statement."""
    out, limit, i = [], None, 0
    create = toks and toks[0].up == 'CREATE'
    while i < len(toks):
        t = toks[i]
        text = t.text
        if t.kind == 'param':
            text = t.text.lower()
        elif t.kind == 'qid':
            text = '"%s"' % t.text[1:-1]
        elif t.kind == 'str':
            if text[0] in 'Nn':
                text = text[1:]
            m = DATE_LIT.match(text)
            if m:
                g = m.groups()
                text = "'%s'" % date_text(g[0], g[1] or g[7], g[2] or g[8], *g[3:7])
        elif t.kind == 'word':
            up = t.up
            if up == 'TOP' and i == 1 and toks[0].up == 'SELECT':
                j = i + 1
                if toks[j].text == '(':
                    limit, i = toks[j + 1].text, j + 3
                else:
                    limit, i = toks[j].text, j + 1
                continue
            if create and up == 'INT' and i + 1 < len(toks) and toks[i + 1].up == 'IDENTITY':
                # int IDENTITY(a,b) [NOT NULL] [PRIMARY KEY] -> SQLite's autoincrementing key
                i += 2
                if i < len(toks) and toks[i].text == '(':
                    while toks[i].text != ')':
                        i += 1
                    i += 1
                rest = [x.up for x in toks[i:i + 4]]
                if rest[:2] == ['NOT', 'NULL']:
                    i, rest = i + 2, rest[2:]
                if rest[:2] == ['PRIMARY', 'KEY']:
                    i += 2
                out.append('integer PRIMARY KEY AUTOINCREMENT')
                continue
            if create and up in ('CLUSTERED', 'NONCLUSTERED'):
                i += 1
                continue
            if create and up in TEXT_TYPES and i > 0 and toks[i - 1].kind in ('word', 'qid'):
                out.append(text)
                i += 1
                if i < len(toks) and toks[i].text == '(':
                    size = toks[i + 1].text
                    i += 3
                    if size.upper() != 'MAX':
                        out.append('(%s)' % size)
                out.append('COLLATE NOCASE')
                continue
        out.append(text)
        i += 1
    sql = ' '.join(out)
    if limit is not None:
        sql += ' LIMIT ' + limit
    return sql


def base_table(toks):
    """The one table a single-table SELECT reads (for browse-mode TABNAME/COLINFO), else None."""
    ups = [t.up for t in toks]
    if 'FROM' not in ups or 'JOIN' in ups:
        return None
    i = ups.index('FROM') + 1
    if i >= len(toks) or toks[i].kind not in ('word', 'qid'):
        return None
    if i + 1 < len(toks) and toks[i + 1].text in (',', '.'):
        return None
    name = toks[i].text
    return name[1:-1] if toks[i].kind == 'qid' else name
