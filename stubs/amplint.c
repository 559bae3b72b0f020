/* Stand-in for amplint.dll, built as libamplint.so: only the functions that src/modAmpMain.vb
   declares. It reads the <stub>.nl that the stand-in AMPL.exe writes (ampl.c) and answers from
   it; values and exact gradients come from the expression trees (model.c). The handle asl is a
   pointer to the model. */
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "model.h"

typedef struct {
    Stats st;
    double *lb, *ub, *conLb, *conUb, *objConst;
    short *conType, *sense;
    char **name;
    Node **con, **obj;
} Model;

#define MODEL ((Model *)(intptr_t)asl)

static Model *reading;

static Node *findVar(const char *name)
{
    Node *e;
    int i;
    for (i = 0; i < reading->st.n_var; i++)
        if (!strcmp(reading->name[i], name)) {
            e = node('v', NULL, NULL);
            e->k = i;
            return e;
        }
    return NULL;
}

static double number(void)
{
    char *end;
    double v = strtod(src, &end);
    if (end == src)
        fail("expected a number");
    src = end;
    return v;
}

static Node *function(Model *m, short type, int i)
{
    if (type == 0)
        return i >= 0 && i < m->st.n_obj ? m->obj[i] : NULL;
    return i >= 0 && i < m->st.n_con ? m->con[i] : NULL;
}

/* A polynomial's degree, or 3 for anything above 2 or not a polynomial */
static int degree(const Node *e)
{
    int a, b;
    double p;
    if (!hasVar(e))
        return 0;
    switch (e->op) {
    case 'v': return 1;
    case 'u': return degree(e->a);
    case 'f': return 3;
    case '/': return hasVar(e->b) ? 3 : degree(e->a);
    case '+':
    case '-':
        a = degree(e->a), b = degree(e->b);
        return a > b ? a : b;
    case '*':
        a = degree(e->a) + degree(e->b);
        return a > 3 ? 3 : a;
    }
    p = hasVar(e->b) ? 3 : eval(e->b, NULL);
    if (p != 0 && p != 1 && p != 2)
        return 3;
    a = degree(e->a) * (int)p;
    return a > 3 ? 3 : a;
}

void cleanup(int64_t asl)
{
    Model *m = MODEL;
    int i;
    if (!m)
        return;
    for (i = 0; i < m->st.n_con; i++)
        freeNode(m->con[i]);
    for (i = 0; i < m->st.n_obj; i++)
        freeNode(m->obj[i]);
    for (i = 0; i < m->st.n_var && m->name; i++)
        free(m->name[i]);
    free(m->lb), free(m->ub), free(m->conLb), free(m->conUb), free(m->objConst);
    free(m->conType), free(m->sense), free(m->name), free(m->con), free(m->obj);
    free(m);
}

int64_t ParseFile(const char *stub)
{
    char path[4096], *text;
    Model *m;
    int i, nv, nc, no;
    snprintf(path, sizeof path, "%s.nl", stub);
    slashes(path);
    if (!(text = readFile(path)))
        return 0;
    reading = m = calloc(1, sizeof *m);
    lookup = findVar;
    src = text;
    srcName = path;
    line = 1;
    if (setjmp(failed)) {
        free(text);
        cleanup((intptr_t)m);
        return 0;
    }
    for (i = 0; i < 20; i++)
        (&m->st.n_var)[i] = (int)number();
    nv = m->st.n_var, nc = m->st.n_con, no = m->st.n_obj;
    if (nv < 0 || nc < 0 || no < 0)
        fail("a negative count");
    m->lb = calloc(nv + 1, sizeof(double)), m->ub = calloc(nv + 1, sizeof(double));
    m->name = calloc(nv + 1, sizeof(char *));
    m->conLb = calloc(nc + 1, sizeof(double)), m->conUb = calloc(nc + 1, sizeof(double));
    m->conType = calloc(nc + 1, sizeof(short)), m->con = calloc(nc + 1, sizeof(Node *));
    m->objConst = calloc(no + 1, sizeof(double)), m->sense = calloc(no + 1, sizeof(short));
    m->obj = calloc(no + 1, sizeof(Node *));
    for (i = 0; i < nv; i++) {
        m->lb[i] = number();
        m->ub[i] = number();
        next();
        if (tok != T_NAME)
            fail("expected a name");
        m->name[i] = strdup(tokText);
    }
    for (i = 0; i < nc + no; i++) {
        short code = (short)number();
        double first = number();
        if (i < nc) {
            m->conType[i] = code;
            m->conLb[i] = first;
            m->conUb[i] = number();
        } else {
            m->sense[i - nc] = code;
            m->objConst[i - nc] = first;
        }
        next();
        *(i < nc ? &m->con[i] : &m->obj[i - nc]) = expression();
        if (tok != ';')
            fail("expected ';'");
    }
    free(text);
    return (intptr_t)m;
}

void statistics(Stats *stats, int64_t asl)
{
    *stats = MODEL->st;
}

void GetBoundType(short **type, double **lower, double **upper, int64_t asl)
{
    int i;
    for (i = 0; i < MODEL->st.n_con; i++) {
        (*type)[i] = MODEL->conType[i];
        (*lower)[i] = MODEL->conLb[i];
        (*upper)[i] = MODEL->conUb[i];
    }
}

void GetObjType(short **sense, int64_t asl)
{
    memcpy(*sense, MODEL->sense, MODEL->st.n_obj * sizeof(short));
}

int GetVarBounds(double **lower, double **upper, int64_t asl)
{
    memcpy(*lower, MODEL->lb, MODEL->st.n_var * sizeof(double));
    memcpy(*upper, MODEL->ub, MODEL->st.n_var * sizeof(double));
    return MODEL->st.n_var;
}

int SizeofCgrad(int i, int64_t asl)
{
    return varsOf(function(MODEL, 1, i), MODEL->st.n_var, NULL);
}

int SizeofOgrad(int i, int64_t asl)
{
    return varsOf(function(MODEL, 0, i), MODEL->st.n_var, NULL);
}

int GetCgrad(int **list, int i, int64_t asl)
{
    return varsOf(function(MODEL, 1, i), MODEL->st.n_var, *list);
}

int GetOgrad(int **list, int i, int64_t asl)
{
    return varsOf(function(MODEL, 0, i), MODEL->st.n_var, *list);
}

/* type 0 an objective, 1 a constraint */
int QuadCheck(short type, int i, int64_t asl)
{
    Node *e = function(MODEL, type, i);
    return e && degree(e) <= 2;
}

/* -1 on success; 0 for a number out of range or a value that is not finite */
short FuncVal(double *ans, short type, int i, double **point, int64_t asl)
{
    Node *e = function(MODEL, type, i);
    if (!e)
        return 0;
    *ans = eval(e, *point);
    return isfinite(*ans) ? -1 : 0;
}

short GradVal(double **ans, short type, int i, double **point, int64_t asl)
{
    Node *e = function(MODEL, type, i);
    int j;
    if (!e || !isfinite(eval(e, *point)))
        return 0;
    for (j = 0; j < MODEL->st.n_var; j++)
        if (!isfinite((*ans)[j] = deriv(e, j, *point)))
            return 0;
    return -1;
}

double ObjConstVal(int i, int64_t asl)
{
    return MODEL->objConst[i];
}

/* Evaluation here works on the expression trees and needs no preparation for quadratics. */
void MPRqp_opify(int64_t asl)
{
}
