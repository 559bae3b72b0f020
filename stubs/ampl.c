/* Stand-in for AMPL's translator (AMPL.exe), for a small subset of the modelling language.
   Called as `AMPL.exe model [data] genmodel`, it reads the files in order: params, vars,
   objectives, constraints, `option auxfiles`, and `write 'b<stub>'`, which writes <stub>.nl for
   libamplint.so (this folder's own text format) and <stub>.row and <stub>.col when auxfiles
   asks for them. An error prints the file and what was found there, and exits non-zero. */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include "model.h"

#define MAXN 4096

typedef struct {
    char name[64];
    Node *lb, *ub;
    int isInt, nlc, nlo, rank;
    double l, u;
} Var;

typedef struct {
    char name[64];
    Node *value;      /* evaluated at write, once the data has been read */
} Param;

typedef struct {
    char name[64];
    int sense;        /* 21 minimize, 22 maximize; 0 for a constraint */
    int rel;          /* T_LE, T_GE, '=' or T_EQ; 'R' for a range lo <= e <= hi */
    Node *e, *lo, *hi;
    int nl, rank;
} Func;

static Var vars[MAXN];
static Param params[MAXN];
static Func funcs[MAXN];
static int nVar, nParam, nFunc;
static char auxfiles[64];

static Node *find(const char *name)
{
    Node *e = NULL;
    int i;
    for (i = 0; i < nVar && !e; i++)
        if (!strcmp(vars[i].name, name))
            e = node('v', NULL, NULL), e->k = i;
    for (i = 0; i < nParam && !e; i++)
        if (!strcmp(params[i].name, name))
            e = node('p', NULL, NULL), e->k = i;
    return e;
}

static void name(char *to)
{
    if (tok != T_NAME)
        fail("expected a name");
    snprintf(to, 64, "%.63s", tokText);
    next();
}

static Node *constant(void)
{
    Node *e = expression();
    if (hasVar(e))
        fail("a variable in a constant expression");
    return e;
}

/* Puts the params' values in place of their names */
static Node *resolve(Node *e)
{
    if (!e)
        return e;
    if (e->op == 'p') {
        if (!params[e->k].value)
            fail("param %s has no value", params[e->k].name);
        e->op = 'n';
        e->v = eval(resolve(params[e->k].value), NULL);
    }
    resolve(e->a);
    resolve(e->b);
    return e;
}

static double bound(Node *e, double none)
{
    return e ? eval(resolve(e), NULL) : none;
}

/* Marks the variables that stand nonlinearly in e; all marks every variable below */
static void nonlinear(const Node *e, char *mark, int all)
{
    if (!e)
        return;
    if (all) {
        markVars(e, mark);
        return;
    }
    if (e->op == '*')
        all = hasVar(e->a) && hasVar(e->b);
    else if (e->op == '/')
        all = hasVar(e->b);
    else if (e->op == '^')
        all = hasVar(e->b) || eval(e->b, NULL) != 1;
    else if (e->op == 'f')
        all = 1;
    nonlinear(e->a, mark, all);
    nonlinear(e->b, mark, all);
}

/* Adds the terms of the sum e (times sign) that hold variables to *body; returns the rest */
static double split(Node *e, int sign, Node **body)
{
    if (e->op == '+' || e->op == '-')
        return split(e->a, sign, body) + split(e->b, e->op == '-' ? -sign : sign, body);
    if (e->op == 'u')
        return split(e->a, -sign, body);
    if (!hasVar(e))
        return sign * eval(e, NULL);
    *body = *body ? node(sign > 0 ? '+' : '-', *body, e) : sign > 0 ? e : node('u', e, NULL);
    return 0;
}

static void print(FILE *f, const Node *e)
{
    if (e->op == 'n') {
        fprintf(f, e->v < 0 ? "(%.17g)" : "%.17g", e->v);
    } else if (e->op == 'v') {
        fputs(vars[e->k].name, f);
    } else if (e->op == 'u' || e->op == 'f') {
        fprintf(f, "%s(", e->op == 'u' ? "-" : funcNames[e->k]);
        print(f, e->a);
        fputc(')', f);
    } else {
        fputc('(', f);
        print(f, e->a);
        fputc(e->op, f);
        print(f, e->b);
        fputc(')', f);
    }
}

static FILE *create(const char *stub, const char *ext)
{
    char path[1100];
    FILE *f;
    snprintf(path, sizeof path, "%s%s", stub, ext);
    if (!(f = fopen(path, "w")))
        fail("can't write %s", path);
    return f;
}

static int longer(int len, const char *name)
{
    return (int)strlen(name) > len ? (int)strlen(name) : len;
}

static void writeStub(const char *stub)
{
    Stats st = { 0 };
    char mark[MAXN];
    int i, j, r, cOnly = 0, oOnly = 0, cFirst;
    FILE *nl, *row = NULL, *col = NULL;

    for (i = 0; i < nVar; i++) {
        vars[i].l = bound(vars[i].lb, -HUGE_VAL);
        vars[i].u = bound(vars[i].ub, HUGE_VAL);
        vars[i].nlc = vars[i].nlo = 0;
    }
    for (i = 0; i < nFunc; i++) {
        Func *f = &funcs[i];
        resolve(f->e);
        memset(mark, 0, nVar);
        nonlinear(f->e, mark, 0);
        f->nl = 0;
        for (j = 0; j < nVar; j++)
            if (mark[j]) {
                f->nl = 1;
                if (f->sense)
                    vars[j].nlo = 1;
                else
                    vars[j].nlc = 1;
            }
        *(f->sense ? &st.nzo : &st.nzc) += varsOf(f->e, nVar, NULL);
        /* constraints, then objectives; the nonlinear first in each */
        f->rank = (f->sense ? 2 : 0) + !f->nl;
        st.maxrownamelen = longer(st.maxrownamelen, f->name);
        if (f->sense) {
            st.n_obj++;
            st.nlo += f->nl;
        } else {
            st.n_con++;
            st.nlc += f->nl;
            st.nranges += f->rel == 'R';
        }
    }
    for (i = 0; i < nVar; i++) {
        Var *v = &vars[i];
        st.nlvb += v->nlc && v->nlo;
        st.nlvbi += v->nlc && v->nlo && v->isInt;
        cOnly += v->nlc && !v->nlo;
        oOnly += v->nlo && !v->nlc;
        st.nlvci += v->nlc && !v->nlo && v->isInt;
        st.nlvoi += v->nlo && !v->nlc && v->isInt;
        st.maxcolnamelen = longer(st.maxcolnamelen, v->name);
    }
    /* the smaller of the constraint-only and objective-only blocks comes first */
    cFirst = oOnly >= cOnly;
    st.nlvc = cFirst ? st.nlvb + cOnly : st.nlvb + oOnly + cOnly;
    st.nlvo = cFirst ? st.nlvb + cOnly + oOnly : st.nlvb + oOnly;
    for (i = 0; i < nVar; i++) {
        Var *v = &vars[i];
        r = v->nlc && v->nlo ? 0 : v->nlc ? (cFirst ? 2 : 4) : v->nlo ? (cFirst ? 4 : 2) : 6;
        /* integers last in each nonlinear block; linear: continuous, binary, other integers */
        v->rank = r < 6 ? r + v->isInt : !v->isInt ? 6 : v->l == 0 && v->u == 1 ? 7 : 8;
        st.nbv += v->rank == 7;
        st.niv += v->rank == 8;
    }
    st.n_var = nVar;

    nl = create(stub, ".nl");
    if (strchr(auxfiles, 'r'))
        row = create(stub, ".row");
    if (strchr(auxfiles, 'c'))
        col = create(stub, ".col");
    for (i = 0; i < 20; i++)
        fprintf(nl, "%d ", (&st.n_var)[i]);
    fputc('\n', nl);
    for (r = 0; r < 9; r++)
        for (i = 0; i < nVar; i++)
            if (vars[i].rank == r) {
                fprintf(nl, "%.17g %.17g %s\n", vars[i].l, vars[i].u, vars[i].name);
                if (col)
                    fprintf(col, "%s\n", vars[i].name);
            }
    for (r = 0; r < 4; r++)
        for (i = 0; i < nFunc; i++) {
            Func *f = &funcs[i];
            Node *body = NULL;
            double c, lo, hi;
            if (f->rank != r)
                continue;
            if (row)
                fprintf(row, "%s\n", f->name);
            c = split(f->e, 1, &body);
            if (f->sense) {
                fprintf(nl, "%d %.17g ", f->sense, c);
                print(nl, f->e);
            } else {
                /* 0 - c: never -0 */
                lo = f->rel == 'R' ? bound(f->lo, 0) - c : f->rel == T_LE ? -HUGE_VAL : 0 - c;
                hi = f->rel == 'R' ? bound(f->hi, 0) - c : f->rel == T_GE ? HUGE_VAL : 0 - c;
                fprintf(nl, "%d %.17g %.17g ", f->rel == 'R' ? 4 : f->rel == T_LE ? 2 : f->rel == T_GE ? 3 : 5, lo, hi);
                if (body)
                    print(nl, body);
                else
                    fputc('0', nl);
            }
            fputs(";\n", nl);
        }
    fclose(nl);
    if (row)
        fclose(row);
    if (col)
        fclose(col);
}

static int relation(void)
{
    int r = tok;
    if (r != T_LE && r != T_GE && r != '=' && r != T_EQ)
        fail("expected <=, >= or =");
    next();
    return r;
}

/* Reads one statement; returns 0 at quit */
static int statement(void)
{
    char word[64], stub[1024];
    Func *f;
    Var *v;
    Node *body;
    int i;
    name(word);
    if (!strcmp(word, "quit"))
        return 0;
    if (nVar == MAXN || nParam == MAXN || nFunc == MAXN)
        fail("more than %d names", MAXN);
    if (!strcmp(word, "param")) {
        name(word);
        for (i = 0; i < nParam && strcmp(params[i].name, word); i++)
            ;
        if (i == nParam)
            strcpy(params[nParam++].name, word);
        if (tok == T_SET) {
            next();
            params[i].value = constant();
        }
    } else if (!strcmp(word, "var")) {
        v = &vars[nVar];
        name(v->name);
        while (tok != ';') {
            if (tok == T_GE || tok == T_LE) {
                i = tok;
                next();
                *(i == T_GE ? &v->lb : &v->ub) = constant();
                continue;
            }
            if (tok == T_NAME && (!strcmp(tokText, "integer") || !strcmp(tokText, "binary"))) {
                v->isInt = 1;
                if (tokText[0] == 'b') {
                    v->lb = node('n', NULL, NULL);
                    v->ub = node('n', NULL, NULL);
                    v->ub->v = 1;
                }
            } else if (tok != ',') {
                fail("expected a var attribute");
            }
            next();
        }
        nVar++;
    } else if (!strcmp(word, "minimize") || !strcmp(word, "maximize")) {
        f = &funcs[nFunc++];
        f->sense = word[1] == 'i' ? 21 : 22;
        name(f->name);
        expect(':', "':'");
        f->e = expression();
    } else if (!strcmp(word, "subject") || !strcmp(word, "s.t.")) {
        if (word[1] == 'u') {
            if (tok != T_NAME || strcmp(tokText, "to"))
                fail("expected 'to'");
            next();
        }
        f = &funcs[nFunc++];
        name(f->name);
        expect(':', "':'");
        f->e = expression();
        f->rel = relation();
        f->lo = expression();
        if (f->rel == T_LE && tok == T_LE) {       /* the range lo <= e <= hi */
            if (hasVar(f->e))
                fail("a range needs constant ends");
            next();
            body = f->lo;
            f->lo = f->e;
            f->e = body;
            f->hi = constant();
            f->rel = 'R';
        } else {
            f->e = node('-', f->e, f->lo);     /* e1 REL e2 is e1 - e2 REL 0 */
            f->lo = NULL;
        }
    } else if (!strcmp(word, "option")) {
        i = tok == T_NAME && !strcmp(tokText, "auxfiles");
        name(word);
        if (tok != T_NAME && tok != T_NUM && tok != T_STR)
            fail("expected the option's value");
        if (i)
            snprintf(auxfiles, sizeof auxfiles, "%.63s", tokText);
        next();
    } else if (!strcmp(word, "write")) {
        if (tok != T_STR || !tokText[0])
            fail("expected 'b<stub>'");
        strcpy(stub, tokText + 1);
        slashes(stub);
        next();
        expect(';', "';'");
        writeStub(stub);
        return 1;
    } else if (strcmp(word, "model") && strcmp(word, "data")) {
        fail("unknown statement %s", word);
    }
    expect(';', "';'");
    return 1;
}

int main(int argc, char **argv)
{
    char *text;
    int i;
    lookup = find;
    if (setjmp(failed)) {
        fprintf(stderr, "%s\n", failure);
        return 1;
    }
    for (i = 1; i < argc; i++) {
        slashes(argv[i]);
        if (!(text = readFile(argv[i]))) {
            fprintf(stderr, "%s: can't read the file\n", argv[i]);
            return 1;
        }
        src = text;
        srcName = argv[i];
        line = 1;
        for (next(); tok != T_EOF;)
            if (!statement())
                return 0;
        free(text);
    }
    return 0;
}
