// Stand-in for ucalc.dll, the native engine that src/uCalcNET.vb declares: a Windows DLL that can't be
// had here. It answers the commands that src/ sends and hands the arithmetic to muparser.
#include <muParser.h>
#include <sys/mman.h>
#include <cstdint>
#include <cstdio>
#include <cstring>
#include <map>
#include <vector>

typedef double (*ucCallback)(double, int);
// A function or operator: its parameters and body, or the callback that computes it.
struct Def { std::vector<std::string> params; std::string body; ucCallback cb; };

static mu::Parser* p;
static std::map<int, std::string> items;  // handle -> text to evaluate
static std::map<std::string, int> names;  // defined name -> handle
static std::map<std::string, double> vals;
static std::map<int, std::string> msgs;
static std::multimap<int, std::pair<std::string, std::string>, std::greater<int>> rules;  // rank -> pattern, replacement
static std::vector<Def*> ops;
static int last, err;
static std::string expr, msg, tok;

static double run(Def* d, const double* a, int n) {
  if (d->cb) return d->cb(a[0], n);
  mu::Parser q(*p);
  std::vector<double> v(a, a + n);
  for (int i = 0; i < n && i < (int)d->params.size(); i++) q.DefineVar(d->params[i], &v[i]);
  q.SetExpr(d->body);
  return q.Eval();
}
static double fun(void* d, const double* a, int n) { return run((Def*)d, a, n); }
// muparser's operators take no user data: each slot has its own trampoline.
template <int I> double un(double a) { return run(ops[I], &a, 1); }
template <int I> double bin(double a, double b) { double v[] = {a, b}; return run(ops[I], v, 2); }
#define SLOTS(f) {f<0>, f<1>, f<2>, f<3>, f<4>, f<5>, f<6>, f<7>}
static mu::fun_type1 uns[] = SLOTS(un);
static mu::fun_type2 bins[] = SLOTS(bin);

static std::string trim(const std::string& s) {
  size_t b = s.find_first_not_of(' ');
  return b == std::string::npos ? "" : s.substr(b, s.find_last_not_of(' ') - b + 1);
}

// Matches a syntax pattern at s[i]; a {name} takes the balanced text up to the pattern's next character.
static bool match(const std::string& pat, const std::string& s, size_t i, size_t& end, std::map<std::string, std::string>& caps) {
  if (isalpha(pat[0]) && i && (isalnum(s[i - 1]) || s[i - 1] == '_')) return false;
  for (size_t j = 0; j < pat.size(); j++) {
    if (pat[j] == ' ') continue;
    while (i < s.size() && s[i] == ' ') i++;
    if (pat[j] == '{') {
      size_t k = pat.find('}', j), b = i, n = pat.find_first_not_of(' ', k + 1);
      char stop = n == std::string::npos ? 0 : pat[n];
      for (int depth = 0; i < s.size() && (depth || (s[i] != stop && s[i] != ')')); i++) depth += (s[i] == '(') - (s[i] == ')');
      caps[pat.substr(j + 1, k - j - 1)] = trim(s.substr(b, i - b));
      j = k;
    } else if (i < s.size() && s[i] == pat[j]) i++;
    else return false;
  }
  end = i;
  return true;
}

static std::string expand(std::string s) {
  for (int n = 0; n < 100; n++) {
    bool hit = false;
    for (auto r = rules.begin(); r != rules.end() && !hit; r++)
      for (size_t i = 0, end; i < s.size() && !hit; i++) {
        std::map<std::string, std::string> caps;
        if (s[i] == ' ' || !match(r->second.first, s, i, end, caps)) continue;
        std::string out = r->second.second;
        for (auto& c : caps)
          for (size_t k = 0; (k = out.find("{" + c.first + "}", k)) != std::string::npos; k += c.second.size())
            out.replace(k, c.first.size() + 2, c.second);
        s.replace(i, end - i, out);
        hit = true;
      }
    if (!hit) break;
  }
  return s;
}

static void fail(mu::ParserError& x) { err = x.GetCode() + 1; msg = x.GetMsg(); tok = x.GetToken(); }

static double eval(const std::string& s) {
  err = 0; msg = tok = ""; expr = s;
  try { p->SetExpr(s); return p->Eval(); } catch (mu::ParserError& x) { fail(x); return 0; }
}

static std::string message(int n) {
  if (!n) n = err;
  return msgs.count(n) ? msgs[n] : n == err && !msg.empty() ? msg : mu::ParserErrorMsg::Instance()[n - 1];
}

static std::string fmt(double v) { char b[32]; snprintf(b, sizeof b, "%.15g", v); return b; }

// Text handed back as an Integer address must lie below 2 GiB.
static int low(const std::string& s) {
  static char* b;
  for (uintptr_t h = 0x10000000; !b && h < 0x80000000; h += 0x1000000) {
    void* m = mmap((void*)h, 1 << 20, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE, -1, 0);
    if (m != MAP_FAILED) b = (char*)m;
  }
  snprintf(b, 1 << 20, "%s", s.c_str());
  return (int)(intptr_t)b;
}

// "Var: x [= expr | At N]", "Func[:]: f(a, b) [= body | At N]", "Op[:]: [prec] {a} op {b} [= body]".
static int define(std::string t, ucCallback cb) {
  size_t c = t.find(':');
  std::string kind = t.substr(0, c), name;
  t = t.substr(c + 1 + (t[c + 1] == ':'));
  size_t at = t.find(" At ");
  intptr_t addr = at == std::string::npos ? 0 : atoll(t.c_str() + at + 4);
  if (addr) t.erase(at);
  size_t b = t.rfind('}'), e = t.find('=', b == std::string::npos ? 0 : b);
  Def* d = new Def{{}, e == std::string::npos ? "" : trim(t.substr(e + 1)), kind == "Var" ? nullptr : cb ? cb : (ucCallback)addr};
  std::string head = trim(t.substr(0, e));
  try {
    if (kind == "Var") {
      name = head;
      p->DefineVar(name, addr ? (double*)addr : &(vals[name] = d->body.empty() ? 0 : run(d, nullptr, 0)));
    } else if (kind == "Func") {
      size_t o = head.find('(');
      name = trim(head.substr(0, o));
      for (size_t i = o + 1, j; i < head.size(); i = j + 1) {
        std::string v = trim(head.substr(i, (j = head.find_first_of(",)", i)) - i));
        if (!v.empty()) d->params.push_back(v);
      }
      p->DefineFunUserData(name, fun, d);
    } else {
      std::vector<std::string> w;
      for (size_t i = 0, j; i < head.size(); i = j + 1)
        if ((j = std::min(head.find(' ', i), head.size())) > i) w.push_back(head.substr(i, j - i));
      int prec = isdigit(w[0][0]) ? std::stoi(w[0]) : 6;
      if (isdigit(w[0][0])) w.erase(w.begin());
      for (auto& x : w)
        if (x[0] == '{') d->params.push_back(x.substr(1, x.size() - 2)); else name = x;
      if (ops.size() == 8) throw mu::ParserError("No operator slot left");
      size_t slot = ops.size();
      ops.push_back(d);
      if (w.size() == 3) p->DefineOprt(name, bins[slot], prec);
      else if (w[0][0] == '{') p->DefinePostfixOprt(name, uns[slot]);
      else p->DefineInfixOprt(name, uns[slot]);
    }
  } catch (mu::ParserError& x) { fail(x); return 0; }
  items[++last] = name;
  return names[name] = last;
}

static std::string text(int c, const char* t, int a) {
  switch (c) {
    case 6: { double v = eval(expand(t)); return err ? message(0) : fmt(v); }
    case 10: return fmt(eval(items[a]));
    case 60: return expr;
    case 62: return tok;
    case 92: return message(a);
    case 95: return expand(t);
  }
  return "";
}

static int number(int c, const char* t, int a, ucCallback cb) {
  switch (c) {
    case 1: return define(t, cb);
    case 2: {
      std::string s = t;
      size_t k = s.find("::=");
      rules.insert({a, {trim(s.substr(0, k)), trim(s.substr(k + 3))}});
      return rules.size();
    }
    case 18: return err;
    case 21: items[++last] = expand(t); return last;
    case 22: items.erase(a); return 0;
    case 30: return err = a;
    case 91: msgs[a] = t; return a;
    case 97: return names.count(t) ? names[t] : 0;
    case 10: case 60: case 62: case 92: return low(text(c, t, a));
  }
  return 0;
}

extern "C" {
int ucInitialize() { if (!p) p = new mu::Parser; return 1; }
int ucIsInitialized() { return p != nullptr; }
int uCalc_(int c, char** t, int a, int, int, int) { ucInitialize(); return number(c, *t, a, nullptr); }
// Command 1 comes only with text by reference and a callback; every other command passes integers.
int uCalc(int c, void* t, void* a, int, int, int) {
  ucInitialize();
  return c == 1 ? number(c, *(char**)t, 0, (ucCallback)a) : number(c, "", (int)(intptr_t)a, nullptr);
}
char* uCalcA(int c, const char* t, int a, int, int, int) { ucInitialize(); return strdup(text(c, t, a).c_str()); }
double uCalcD(int, int, int a, int, int, int) { ucInitialize(); return eval(items[a]); }
}
