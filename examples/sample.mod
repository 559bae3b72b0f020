# A small model for the example program and the tests: continuous, integer, binary and free
# variables; a nonlinear and a linear objective; <=, >=, range and equality constraints.
param a;
param b := 2 * a;

var x >= 0, <= 10;
var y integer >= 0 <= 5;
var z binary;
var w;

minimize cost: x^2 + 3*y + 2;
maximize gain: 2*x + z - w;

subject to quad: x*y + w <= a;
s.t. curve: exp(w) - log(x + 1) >= 1 - b;
s.t. band: -1 <= x + y - z <= b;
s.t. link: x + w = 4;
