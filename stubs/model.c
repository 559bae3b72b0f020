/* Shared by the stand-ins AMPL.exe and libamplint.so; see model.h. */
#include <ctype.h>
#include <math.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "model.h"

const char *src, *srcName;
int tok, line;
double tokNum;
char tokText[1024];
jmp_buf failed;
char failure[1400];
Node *(*lookup)(const char *name);
const char *const funcNames[5] = { "exp", "log", "sqrt", "sin", "cos" };

_Noreturn void fail(const char *fmt, ...)
{
    char what[256];
    va_list ap;
    va_start(ap, fmt);
    vsnprintf(what, sizeof what, fmt, ap);
    va_end(ap);
    snprintf(failure, sizeof failure, "%s, line %d, at '%s': %s", srcName, line,
             tok == T_EOF ? "end of file" : tokText, what);
    longjmp(failed, 1);
}

char *readFile(const char *path)
{
    FILE *f = fopen(path, "rb");
    char *text;
    long n;
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    text = malloc(n + 1);
    text[fread(text, 1, n, f)] = 0;
    fclose(f);
    return text;
}

/* The library builds its paths with '\' */
void slashes(char *path)
{
    for (; *path; path++)
        if (*path == '\\')
            *path = '/';
}

void next(void)
{
    static const char pairs[][3] = { "<=", ">=", "==", ":=" };
    const char *start;
    int i;
    for (;;) {
        while (isspace((unsigned char)*src))
            line += *src++ == '\n';
        if (*src != '#')
            break;
        while (*src && *src != '\n')
            src++;
    }
    start = src;
    if (!*src) {
        tok = T_EOF;
    } else if (isdigit((unsigned char)*src) || (*src == '.' && isdigit((unsigned char)src[1]))) {
        tokNum = strtod(src, (char **)&src);
        tok = T_NUM;
    } else if (isalpha((unsigned char)*src) || *src == '_') {
        while (isalnum((unsigned char)*src) || *src == '_' || *src == '.')   /* '.' for s.t. */
            src++;
        tok = T_NAME;
    } else if (*src == '\'' || *src == '"') {
        for (start = ++src; *src != start[-1]; src++)
            if (!*src)
                fail("a string without its closing quote");
        snprintf(tokText, sizeof tokText, "%.*s", (int)(src++ - start), start);
        tok = T_STR;
        return;
    } else {
        tok = *src++;
        for (i = 0; i < 4; i++)
            if (start[0] == pairs[i][0] && start[1] == pairs[i][1])
                tok = "LGEA"[i], src++;
    }
    snprintf(tokText, sizeof tokText, "%.*s", (int)(src - start), start);
}

void expect(int t, const char *what)
{
    if (tok != t)
        fail("expected %s", what);
    next();
}

Node *node(int op, Node *a, Node *b)
{
    Node *e = calloc(1, sizeof *e);
    e->op = op;
    e->a = a;
    e->b = b;
    return e;
}

static Node *unary(void);

static Node *primary(void)
{
    Node *e;
    int f;
    if (tok == T_NUM) {
        e = node('n', NULL, NULL);
        e->v = tokNum;
    } else if (tok == '(') {
        next();
        e = expression();
        if (tok != ')')
            fail("expected ')'");
    } else if (tok != T_NAME) {
        fail("expected an expression");
    } else {
        for (f = 0; f < 5; f++)
            if (!strcmp(tokText, funcNames[f])) {
                next();
                expect('(', "'('");
                e = node('f', expression(), NULL);
                e->k = f;
                if (tok != ')')
                    fail("expected ')'");
                next();
                return e;
            }
        if (!(e = lookup(tokText)))
            fail("unknown name");
    }
    next();
    return e;
}

/* ^ is right-associative and binds tighter than unary minus: -x^2 is -(x^2) */
static Node *power(void)
{
    Node *e = primary();
    if (tok != '^')
        return e;
    next();
    return node('^', e, unary());
}

static Node *unary(void)
{
    if (tok != '-')
        return power();
    next();
    return node('u', unary(), NULL);
}

static Node *term(void)
{
    Node *e = unary();
    int op;
    while (tok == '*' || tok == '/') {
        op = tok;
        next();
        e = node(op, e, unary());
    }
    return e;
}

Node *expression(void)
{
    Node *e = term();
    int op;
    while (tok == '+' || tok == '-') {
        op = tok;
        next();
        e = node(op, e, term());
    }
    return e;
}

int hasVar(const Node *e)
{
    return e && (e->op == 'v' || hasVar(e->a) || hasVar(e->b));
}

void markVars(const Node *e, char *mark)
{
    if (!e)
        return;
    if (e->op == 'v')
        mark[e->k] = 1;
    markVars(e->a, mark);
    markVars(e->b, mark);
}

/* How many distinct variables e holds; their numbers go to list, ascending, when it is given */
int varsOf(const Node *e, int nVar, int *list)
{
    char *mark = calloc(nVar + 1, 1);
    int j, n = 0;
    markVars(e, mark);
    for (j = 0; j < nVar; j++)
        if (mark[j]) {
            if (list)
                list[n] = j;
            n++;
        }
    free(mark);
    return n;
}

double eval(const Node *e, const double *x)
{
    static double (*const f[5])(double) = { exp, log, sqrt, sin, cos };
    switch (e->op) {
    case 'n': return e->v;
    case 'v': return x[e->k];
    case 'u': return -eval(e->a, x);
    case 'f': return f[e->k](eval(e->a, x));
    case '+': return eval(e->a, x) + eval(e->b, x);
    case '-': return eval(e->a, x) - eval(e->b, x);
    case '*': return eval(e->a, x) * eval(e->b, x);
    case '/': return eval(e->a, x) / eval(e->b, x);
    }
    return pow(eval(e->a, x), eval(e->b, x));
}

/* The partial derivative of e by variable j at x, by the chain rule */
double deriv(const Node *e, int j, const double *x)
{
    double a, b, da, db;
    if (e->op == 'n')
        return 0;
    if (e->op == 'v')
        return e->k == j;
    da = deriv(e->a, j, x);
    db = e->b ? deriv(e->b, j, x) : 0;
    if (da == 0 && db == 0)     /* also where the value has no derivative by other variables */
        return 0;
    if (e->op == 'u')
        return -da;
    a = eval(e->a, x);
    if (e->op == 'f') {
        double outer[5] = { exp(a), 1 / a, 0.5 / sqrt(a), cos(a), -sin(a) };
        return outer[e->k] * da;
    }
    b = eval(e->b, x);
    switch (e->op) {
    case '+': return da + db;
    case '-': return da - db;
    case '*': return da * b + a * db;
    case '/': return (da * b - a * db) / (b * b);
    }
    return hasVar(e->b) ? pow(a, b) * (db * log(a) + b * da / a) : b * pow(a, b - 1) * da;
}

void freeNode(Node *e)
{
    if (!e)
        return;
    freeNode(e->a);
    freeNode(e->b);
    free(e);
}
