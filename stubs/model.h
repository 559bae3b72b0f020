/* Shared by the stand-ins AMPL.exe (ampl.c) and libamplint.so (amplint.c): expression trees,
   the lexer and expression parser of the model subset, evaluation and exact derivatives. */
#include <setjmp.h>

typedef struct Node {
    int op;           /* 'n' number, 'v' variable, 'p' param, 'u' minus, 'f' function, + - * / ^ */
    int k;            /* the variable's, param's or function's number */
    double v;         /* a number's value */
    struct Node *a, *b;
} Node;

/* AmplReader.statistics, field for field */
typedef struct {
    int n_var, nbv, niv, n_con, n_obj, nlo, nranges, nlc, nlnc, nlvb, nlvbi, nlvc, nlvci, nlvo, nlvoi,
        lnc, nzc, nzo, maxrownamelen, maxcolnamelen;
} Stats;

/* Tokens other than single characters */
enum { T_EOF = 0, T_NUM = 'N', T_NAME = 'I', T_STR = 'S', T_LE = 'L', T_GE = 'G', T_EQ = 'E', T_SET = 'A' };

extern const char *src, *srcName;      /* the text being read, and its file for messages */
extern int tok, line;
extern double tokNum;
extern char tokText[1024];
extern jmp_buf failed;                 /* fail() jumps here with the message in failure */
extern char failure[1400];
extern Node *(*lookup)(const char *name);  /* a name in an expression; NULL when unknown */
extern const char *const funcNames[5];

_Noreturn void fail(const char *fmt, ...);
char *readFile(const char *path);
void slashes(char *path);
void next(void);
void expect(int t, const char *what);
Node *node(int op, Node *a, Node *b);
Node *expression(void);
int hasVar(const Node *e);
void markVars(const Node *e, char *mark);
int varsOf(const Node *e, int nVar, int *list);
double eval(const Node *e, const double *x);
double deriv(const Node *e, int j, const double *x);
void freeNode(Node *e);
