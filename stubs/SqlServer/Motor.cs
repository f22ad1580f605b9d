// Sustituto de Microsoft SQL Server (parte 2 de 2): el motor que ejecuta el T-SQL que usa el proyecto
// sobre un archivo SQLite por base de datos (Mono.Data.Sqlite). Solo traduce lo que el proyecto usa:
// nombres entre [corchetes] y con dbo., literales N'…', ISNULL, CONVERT(decimal|float|int|varchar, x[, 126]),
// isnumeric, RTRIM, identity(1,1), TEXT, EXCEPT, '+' entre textos, varias sentencias en un lote,
// DECLARE/SET de variables, @@rowcount, CREATE DATABASE, USE y procedimientos almacenados con RETURN; las
// columnas DATETIME guardan una sola forma de la fecha y SUM, MIN y MAX conservan la escala decimal.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

namespace SustitutoSqlServer
{
    /// <summary>
    /// Runs T-SQL batches against one SQLite file per database: Lexico turns text into tokens and
    /// Dividir splits them into statements. Sentencia handles variables, procedures, transactions
    /// and CREATE DATABASE itself, and passes the rest through Traducir to Consulta, which binds
    /// the referenced variables and converts the values it reads by column type. Procedures are
    /// stored as token text in the __procedimientos table and run again on each EXEC. Unlike SQL
    /// Server, decimal values travel as SQLite REAL doubles.
    /// </summary>
    class ErrorSql : Exception
    {
        public int Numero;
        public ErrorSql(int numero, string mensaje) : base(mensaje) { Numero = numero; }
    }

    class Retorno : Exception
    {
        public object Valor;
        public Retorno(object valor) { Valor = valor; }
    }

    class Columna
    {
        public string Nombre;
        public char Tipo;          // i int, l bigint, b bit, f float, d decimal, t datetime, s texto, x binario
        public int Escala;
        public string Tabla, ColumnaBase;
        public bool EsLlave, EsIdentidad;
    }

    class Resultado
    {
        public List<Columna> Columnas;   // null: sentencia sin filas
        public List<object[]> Filas;
        public long Cuenta = -1;         // filas afectadas o leídas; -1 sin cuenta
    }

    class Token
    {
        public string Texto;
        public char Tipo;   // w palabra, s texto, n número, p puntuación, b [nombre], q "nombre"
        public Token(string texto, char tipo) { Texto = texto; Tipo = tipo; }
        public bool Es(string palabra) { return Tipo == 'w' && string.Equals(Texto, palabra, StringComparison.OrdinalIgnoreCase); }
    }

    [SqliteFunction(Name = "isnumeric", Arguments = 1, FuncType = FunctionType.Scalar)]
    class EsNumerico : SqliteFunction
    {
        public override object Invoke(object[] args)
        {
            object v = args[0];
            if (v == null || v is DBNull) return 0L;
            if (v is long || v is double) return 1L;
            double d;
            // Unlike SQL Server's ISNUMERIC, which also gives 1 for currency signs and thousands
            // separators such as '$' or '1,000', only what double.TryParse reads with
            // NumberStyles.Float and the invariant culture counts here.
            return double.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? 1L : 0L;
        }
    }

    class Motor
    {
        static readonly string[] Inicios = { "SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "EXEC", "EXECUTE", "CREATE", "DROP", "ALTER", "RETURN", "USE", "BEGIN", "COMMIT", "ROLLBACK", "TRUNCATE" };
        static readonly string[] FuncionesTexto = { "RTRIM", "LTRIM", "UPPER", "LOWER", "SUBSTRING", "REPLACE", "LEFT", "RIGHT", "STR" };

        readonly string carpeta;
        SqliteConnection cn;
        public string BaseDatos;
        public bool FmtOnly, NoBrowse;
        long cuentaFilas;

        static Motor() { SqliteFunction.RegisterFunction(typeof(EsNumerico)); }

        public Motor(string carpeta, string baseDatos)
        {
            this.carpeta = carpeta;
            Usar(string.IsNullOrEmpty(baseDatos) ? "master" : baseDatos);
        }

        string Archivo(string bd) { return Path.Combine(carpeta, bd.ToLowerInvariant() + ".db"); }

        void Usar(string bd)
        {
            if (cn != null) cn.Close();
            // Opening creates a missing file, so USE of an unknown database makes an empty one
            // here, where SQL Server fails with an error.
            cn = new SqliteConnection("Data Source=" + Archivo(bd));
            cn.Open();
            NoConsulta("PRAGMA foreign_keys=ON; PRAGMA busy_timeout=5000; CREATE TABLE IF NOT EXISTS __procedimientos (nombre TEXT PRIMARY KEY COLLATE NOCASE, parametros TEXT, cuerpo TEXT)");
            BaseDatos = bd;
        }

        public void Cerrar() { if (cn != null) cn.Close(); }

        void NoConsulta(string sql)
        {
            using (SqliteCommand c = new SqliteCommand(sql, cn)) c.ExecuteNonQuery();
        }

        // ---------------------------------------------------------------- léxico

        public static List<Token> Lexico(string sql)
        {
            List<Token> t = new List<Token>();
            int i = 0, n = sql.Length;
            while (i < n)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                if (c == '-' && i + 1 < n && sql[i + 1] == '-') { while (i < n && sql[i] != '\n') i++; continue; }
                if (c == '/' && i + 1 < n && sql[i + 1] == '*') { int f = sql.IndexOf("*/", i + 2); i = f < 0 ? n : f + 2; continue; }
                int ini = i;
                if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < n && sql[i + 1] == '\''))
                {
                    if (c != '\'') i++;
                    i++;
                    while (i < n) { if (sql[i] == '\'') { if (i + 1 < n && sql[i + 1] == '\'') i += 2; else break; } else i++; }
                    i++;
                    string s = sql.Substring(ini, Math.Min(i, n) - ini);
                    t.Add(new Token(s[0] == '\'' ? s : s.Substring(1), 's'));
                }
                else if (c == '[') { int f = sql.IndexOf(']', i); i = f < 0 ? n : f + 1; t.Add(new Token(sql.Substring(ini, i - ini), 'b')); }
                else if (c == '"') { int f = sql.IndexOf('"', i + 1); i = f < 0 ? n : f + 1; t.Add(new Token(sql.Substring(ini, i - ini), 'q')); }
                else if (char.IsDigit(c) || (c == '.' && i + 1 < n && char.IsDigit(sql[i + 1])))
                {
                    while (i < n && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    if (i < n && (sql[i] == 'e' || sql[i] == 'E')) { i++; if (i < n && (sql[i] == '+' || sql[i] == '-')) i++; while (i < n && char.IsDigit(sql[i])) i++; }
                    t.Add(new Token(sql.Substring(ini, i - ini), 'n'));
                }
                else if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    while (i < n && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++;
                    t.Add(new Token(sql.Substring(ini, i - ini), 'w'));
                }
                else
                {
                    string dos = i + 1 < n ? sql.Substring(i, 2) : "";
                    if (dos == "<=" || dos == ">=" || dos == "<>" || dos == "!=" || dos == "||") { t.Add(new Token(dos, 'p')); i += 2; }
                    else { t.Add(new Token(c.ToString(), 'p')); i++; }
                }
            }
            return t;
        }

        static string Nombre(Token t)
        {
            if (t.Tipo == 'b' || t.Tipo == 'q') return t.Texto.Substring(1, t.Texto.Length - 2);
            return t.Texto;
        }

        static string Unir(IEnumerable<Token> t) { return string.Join(" ", t.Select(x => x.Texto)); }

        // Divide un lote en sentencias: por ';' o por la palabra que inicia otra sentencia.
        public static List<List<Token>> Dividir(List<Token> t)
        {
            List<List<Token>> lista = new List<List<Token>>();
            List<Token> actual = new List<Token>();
            int nivel = 0;
            for (int i = 0; i < t.Count; i++)
            {
                Token k = t[i];
                if (actual.Count >= 2 && actual[0].Es("CREATE") && (actual[1].Es("PROCEDURE") || actual[1].Es("PROC"))) { actual.Add(k); continue; }
                if (k.Texto == "(") nivel++;
                if (k.Texto == ")") nivel--;
                if (nivel == 0 && k.Texto == ";") { if (actual.Count > 0) lista.Add(actual); actual = new List<Token>(); continue; }
                if (nivel == 0 && actual.Count > 0 && k.Tipo == 'w' && Inicios.Any(x => k.Es(x)) && NuevaSentencia(actual, k, i + 1 < t.Count ? t[i + 1] : null))
                {
                    lista.Add(actual); actual = new List<Token>();
                }
                actual.Add(k);
            }
            if (actual.Count > 0) lista.Add(actual);
            return lista;
        }

        static bool NuevaSentencia(List<Token> actual, Token k, Token siguiente)
        {
            Token previo = actual[actual.Count - 1];
            string primero = actual[0].Texto.ToUpperInvariant();
            if (previo.Es("ON") || previo.Es("UNION") || previo.Es("ALL") || previo.Es("EXCEPT") || previo.Es("INTERSECT") || previo.Es("AS") || previo.Texto == "=") return false;
            if (k.Es("SELECT") && primero == "INSERT" && !actual.Any(x => x.Es("VALUES"))) return false;
            if (k.Es("SET") && primero == "UPDATE" && !actual.Skip(1).Any(x => x.Es("SET"))) return false;
            if (k.Es("BEGIN") && primero == "CREATE") return false;
            if ((k.Es("COMMIT") || k.Es("ROLLBACK")) && primero == "BEGIN") return true;
            if (primero == "BEGIN" && actual.Count == 1) return false;
            return true;
        }

        // ---------------------------------------------------------------- ejecución

        public List<Resultado> Ejecutar(string lote, Dictionary<string, object> parametros)
        {
            List<Resultado> res = new List<Resultado>();
            Dictionary<string, object> vars = new Dictionary<string, object>(parametros, StringComparer.OrdinalIgnoreCase);
            foreach (List<Token> s in Dividir(Lexico(lote)))
                Sentencia(s, vars, res);
            foreach (string k in parametros.Keys.ToList()) parametros[k] = vars[k];
            return res;
        }

        void Sentencia(List<Token> s, Dictionary<string, object> vars, List<Resultado> res)
        {
            string uno = s[0].Texto.ToUpperInvariant();
            string dos = s.Count > 1 ? s[1].Texto.ToUpperInvariant() : "";
            if (uno == "DECLARE")
            {
                foreach (List<Token> d in PartirComas(s, 1, s.Count))
                {
                    int igual = d.FindIndex(x => x.Texto == "=");
                    vars[d[0].Texto] = igual > 0 ? Evaluar(d.Skip(igual + 1).ToList(), vars) : null;
                }
                return;
            }
            if (uno == "SET")
            {
                if (s[1].Texto.StartsWith("@") && s.Count > 3 && s[2].Texto == "=")
                    vars[s[1].Texto] = Evaluar(s.Skip(3).ToList(), vars);
                else if (dos == "FMTONLY") FmtOnly = s.Count > 2 && s[2].Es("ON");
                else if (dos == "NO_BROWSETABLE") NoBrowse = s.Count > 2 && s[2].Es("ON");
                return;
            }
            if (uno == "USE") { Usar(Nombre(s[1])); return; }
            if (uno == "RETURN") throw new Retorno(s.Count > 1 ? Evaluar(s.Skip(1).ToList(), vars) : 0L);
            if (uno == "EXEC" || uno == "EXECUTE") { Llamar(s, vars, res); return; }
            if (uno == "BEGIN" || uno == "COMMIT" || uno == "ROLLBACK")
            {
                // Each BEGIN opens a SQLite transaction, which cannot nest, whereas SQL Server
                // counts nested BEGIN TRAN; any words after BEGIN, COMMIT or ROLLBACK, such as a
                // transaction name, are ignored.
                if (!FmtOnly) NoConsulta(uno == "BEGIN" ? "BEGIN" : uno);
                return;
            }
            if (uno == "CREATE" && dos == "DATABASE")
            {
                string bd = Nombre(s[2]);
                if (File.Exists(Archivo(bd))) throw new ErrorSql(1801, "Database '" + bd + "' already exists. Choose a different database name.");
                using (SqliteConnection nueva = new SqliteConnection("Data Source=" + Archivo(bd))) { nueva.Open(); }
                res.Add(new Resultado());
                return;
            }
            if (uno == "CREATE" && (dos == "PROCEDURE" || dos == "PROC")) { CrearProcedimiento(s); res.Add(new Resultado()); return; }
            if (uno == "DROP" && (dos == "PROCEDURE" || dos == "PROC"))
            {
                // Dropping a procedure that does not exist deletes nothing and raises no error,
                // unlike SQL Server.
                Consulta("DELETE FROM __procedimientos WHERE nombre = @n", new Dictionary<string, object> { { "@n", Nombre(s[s.Count - 1]) } }, null);
                res.Add(new Resultado());
                return;
            }
            // With FMTONLY on, SQL Server runs nothing and returns only column metadata; here
            // other statements are skipped, but a SELECT is executed and its rows are then
            // discarded.
            if (FmtOnly && uno != "SELECT") return;
            List<int> escalas;
            string sql = Traducir(s, vars, out escalas);
            Resultado r = Consulta(sql, vars, escalas);
            if (uno == "CREATE" && dos == "TABLE") Fechas(Nombre(s[s.FindIndex(x => x.Texto == "(") - 1]));
            if (r.Columnas != null && FmtOnly) r.Filas.Clear();
            cuentaFilas = r.Cuenta < 0 ? 0 : r.Cuenta;
            res.Add(r);
        }

        static List<List<Token>> PartirComas(List<Token> s, int desde, int hasta)
        {
            List<List<Token>> partes = new List<List<Token>>();
            List<Token> actual = new List<Token>();
            int nivel = 0;
            for (int i = desde; i < hasta; i++)
            {
                if (s[i].Texto == "(") nivel++;
                if (s[i].Texto == ")") nivel--;
                if (nivel == 0 && s[i].Texto == ",") { partes.Add(actual); actual = new List<Token>(); }
                else actual.Add(s[i]);
            }
            if (actual.Count > 0) partes.Add(actual);
            return partes;
        }

        object Evaluar(List<Token> expr, Dictionary<string, object> vars)
        {
            List<Token> s = new List<Token> { new Token("SELECT", 'w') };
            s.AddRange(expr);
            List<int> escalas;
            Resultado r = Consulta(Traducir(s, vars, out escalas), vars, escalas);
            return r.Filas.Count > 0 ? r.Filas[0][0] : null;
        }

        void CrearProcedimiento(List<Token> s)
        {
            int i = 2;
            string nombre = Nombre(s[i]);
            if (i + 2 < s.Count && s[i + 1].Texto == ".") { i += 2; nombre = Nombre(s[i]); }
            i++;
            int como = s.FindIndex(i, x => x.Es("AS"));
            if (como < 0) throw new ErrorSql(156, "Incorrect syntax near the keyword 'PROCEDURE'.");
            List<string> parametros = new List<string>();
            foreach (List<Token> p in PartirComas(s, i, como))
            {
                List<Token> q = p.Where(x => x.Texto != "(" || p.IndexOf(x) != 0).ToList();
                if (q.Count == 0 || !q[0].Texto.StartsWith("@")) continue;
                int igual = q.FindIndex(x => x.Texto == "=");
                parametros.Add(q[0].Texto + "|" + (igual > 0 ? Unir(q.Skip(igual + 1).Where(x => !x.Es("OUTPUT") && !x.Es("OUT") && x.Texto != ")")) : ""));
            }
            List<Token> cuerpo = s.Skip(como + 1).ToList();
            if (cuerpo.Count > 1 && cuerpo[0].Es("BEGIN") && cuerpo[cuerpo.Count - 1].Es("END")) cuerpo = cuerpo.Skip(1).Take(cuerpo.Count - 2).ToList();
            // A second CREATE PROCEDURE with the same name fails on this table's primary key as
            // error 2627, where SQL Server reports that the object already exists.
            Consulta("INSERT INTO __procedimientos (nombre, parametros, cuerpo) VALUES (@n, @p, @c)",
                new Dictionary<string, object> { { "@n", nombre }, { "@p", string.Join(";", parametros) }, { "@c", Unir(cuerpo) } }, null);
        }

        void Llamar(List<Token> s, Dictionary<string, object> vars, List<Resultado> res)
        {
            int i = 1;
            string destino = null;
            if (s[i].Texto.StartsWith("@") && s[i + 1].Texto == "=") { destino = s[i].Texto; i += 2; }
            string nombre = Nombre(s[i]);
            if (i + 2 < s.Count && s[i + 1].Texto == ".") { i += 2; nombre = Nombre(s[i]); }
            i++;
            Resultado def = Consulta("SELECT parametros, cuerpo FROM __procedimientos WHERE nombre = @n", new Dictionary<string, object> { { "@n", nombre } }, null);
            if (def.Filas.Count == 0) throw new ErrorSql(2812, "Could not find stored procedure '" + nombre + "'.");
            string[] declarados = Convert.ToString(def.Filas[0][0]).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
            Dictionary<string, object> locales = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (string d in declarados)
            {
                string[] p = d.Split('|');
                // A declared parameter without a default that the call leaves out stays null,
                // where SQL Server raises an error.
                locales[p[0]] = p[1].Length > 0 ? Evaluar(Lexico(p[1]), vars) : null;
            }
            int posicion = 0;
            foreach (List<Token> a in PartirComas(s, i, s.Count))
            {
                List<Token> valor = a.Where(x => !x.Es("OUTPUT") && !x.Es("OUT")).ToList();
                string nom;
                if (valor.Count > 2 && valor[0].Texto.StartsWith("@") && valor[1].Texto == "=") { nom = valor[0].Texto; valor = valor.Skip(2).ToList(); }
                else if (posicion < declarados.Length) nom = declarados[posicion].Split('|')[0];
                else throw new ErrorSql(8144, "Procedure or function " + nombre + " has too many arguments specified.");
                posicion++;
                locales[nom] = Evaluar(valor, vars);
            }
            object retorno = 0L;
            try
            {
                foreach (List<Token> st in Dividir(Lexico(Convert.ToString(def.Filas[0][1]))))
                    Sentencia(st, locales, res);
            }
            catch (Retorno r) { retorno = r.Valor; }
            // Only the RETURN value reaches the caller; values the body assigns to OUTPUT
            // parameters stay in locales and are not copied back, unlike SQL Server.
            if (destino != null) vars[destino] = retorno;
        }

        // ---------------------------------------------------------------- traducción a SQLite

        string Traducir(List<Token> s, Dictionary<string, object> vars, out List<int> escalas)
        {
            escalas = null;
            List<Token> t = new List<Token>();
            for (int i = 0; i < s.Count; i++)
            {
                Token k = s[i];
                if ((k.Es("dbo") || k.Texto.Equals("[dbo]", StringComparison.OrdinalIgnoreCase)) && i + 1 < s.Count && s[i + 1].Texto == ".") { i++; continue; }
                if (k.Es("CLUSTERED") || k.Es("NONCLUSTERED")) continue;
                if (k.Es("ISNULL")) { t.Add(new Token("IFNULL", 'w')); continue; }
                // SQLite's LENGTH counts trailing spaces, which SQL Server's LEN ignores.
                if (k.Es("LEN")) { t.Add(new Token("LENGTH", 'w')); continue; }
                // This is the count of the last statement that reached Consulta; DECLARE and SET
                // leave it unchanged, while in SQL Server an assignment sets it to 1.
                if (k.Es("@@ROWCOUNT")) { t.Add(new Token(cuentaFilas.ToString(), 'n')); continue; }
                if (k.Es("@@IDENTITY")) { t.Add(new Token("last_insert_rowid()", 'w')); continue; }
                if ((k.Es("SCOPE_IDENTITY") || k.Es("GETDATE")) && i + 2 < s.Count && s[i + 1].Texto == "(" && s[i + 2].Texto == ")")
                {
                    // GETDATE becomes local time in whole seconds, and last_insert_rowid() gives
                    // the last rowid inserted on the connection, or 0, where SCOPE_IDENTITY and
                    // @@IDENTITY give NULL when no identity value was inserted.
                    t.Add(new Token(k.Es("GETDATE") ? "datetime('now','localtime')" : "last_insert_rowid()", 'w'));
                    i += 2;
                    continue;
                }
                if (k.Texto == "(" && i + 2 < s.Count && s[i + 1].Es("max") && s[i + 2].Texto == ")") { i += 2; continue; }
                t.Add(k);
            }
            t = Convertir(t);
            if (t[0].Es("CREATE") && t.Count > 1 && t[1].Es("TABLE")) t = CrearTabla(t);
            if (t[0].Es("SELECT")) t = Seleccion(t, out escalas);
            Concatenar(t);
            return Unir(t);
        }

        // CONVERT(tipo, expr[, estilo]) en su forma de SQLite.
        static List<Token> Convertir(List<Token> t)
        {
            for (int i = 0; i < t.Count; i++)
            {
                bool cast = t[i].Es("CAST");
                if (!((t[i].Es("CONVERT") || cast) && i + 1 < t.Count && t[i + 1].Texto == "(")) continue;
                int fin = Cierre(t, i + 1);
                List<List<Token>> args = PartirComas(t, i + 2, fin);
                if (cast)
                {
                    // CAST(expr AS tipo) es CONVERT(tipo, expr)
                    int como = args[0].FindLastIndex(x => x.Es("AS"));
                    if (como < 0) continue;
                    args = new List<List<Token>> { args[0].Skip(como + 1).ToList(), args[0].Take(como).ToList() };
                }
                List<Token> expr = Convertir(args[1]);
                string tipo = args[0][0].Texto.ToUpperInvariant();
                string e = "(" + Unir(expr) + ")";
                string r;
                if (tipo == "DECIMAL" || tipo == "NUMERIC" || tipo == "MONEY")
                {
                    int escala = tipo == "MONEY" ? 4 : args[0].Count >= 6 ? int.Parse(args[0][4].Texto) : 0;
                    // The value is rounded but stays a double, so digits beyond a double's
                    // precision are lost, unlike SQL Server's exact decimal.
                    r = "ROUND(CAST(" + e + " AS REAL), " + escala + ")";
                }
                else if (tipo == "FLOAT" || tipo == "REAL") r = "CAST(" + e + " AS REAL)";
                else if (tipo.Contains("INT") || tipo == "BIT") r = "CAST(" + e + " AS INTEGER)";
                else if (tipo.Contains("CHAR"))
                {
                    string largo = args[0].Count >= 4 && args[0][2].Tipo == 'n' ? args[0][2].Texto : "30";
                    string estilo = args.Count > 2 ? args[2][0].Texto : "";
                    // For styles 126 and 127 SQL Server omits zero milliseconds; here they are
                    // always written.
                    if (estilo == "126" || estilo == "127") r = "substr(strftime('%Y-%m-%dT%H:%M:%f', " + e + "), 1, " + largo + ")";
                    else if (estilo == "120" || estilo == "121") r = "substr(strftime('%Y-%m-%d %H:%M:%f', " + e + "), 1, " + largo + ")";
                    else r = "substr(CAST(" + e + " AS TEXT), 1, " + largo + ")";
                }
                else r = e;
                // Target types other than decimal, float, integer and character types leave the
                // expression unconverted, where SQL Server would convert it.
                t.RemoveRange(i, fin - i + 1);
                t.Insert(i, new Token(r, 'w'));
                t[i].Tipo = tipo == "DECIMAL" || tipo == "NUMERIC" || tipo == "MONEY" ? 'd' : 'w';
            }
            return t;
        }

        static int Cierre(List<Token> t, int abre)
        {
            int nivel = 0;
            for (int i = abre; i < t.Count; i++)
            {
                if (t[i].Texto == "(") nivel++;
                if (t[i].Texto == ")" && --nivel == 0) return i;
            }
            throw new ErrorSql(102, "Incorrect syntax near '('.");
        }

        // identity(1,1) como llave entera autoincrementable; los textos sin distinguir mayúsculas.
        static List<Token> CrearTabla(List<Token> t)
        {
            bool conLlave = t.Any(x => x.Es("PRIMARY"));
            List<Token> r = new List<Token>();
            for (int i = 0; i < t.Count; i++)
            {
                Token k = t[i];
                if (k.Es("IDENTITY") && i + 1 < t.Count && t[i + 1].Texto == "(")
                {
                    // The seed and increment are dropped, so values start at 1 and grow by 1; when
                    // the table declares a PRIMARY KEY anywhere, the column becomes plain INTEGER
                    // and gets automatic values only if that key is this column.
                    i = Cierre(t, i + 1);
                    r[r.Count - 1] = new Token("INTEGER", 'w');
                    if (!conLlave) r.Add(new Token("PRIMARY KEY AUTOINCREMENT", 'w'));
                    continue;
                }
                r.Add(k);
                string u = k.Texto.ToUpperInvariant();
                if (i > 2 && k.Tipo == 'w' && (u == "VARCHAR" || u == "NVARCHAR" || u == "CHAR" || u == "NCHAR" || u == "TEXT" || u == "NTEXT"))
                {
                    if (i + 1 < t.Count && t[i + 1].Texto == "(") { int fin = Cierre(t, i + 1); r.AddRange(t.Skip(i + 1).Take(fin - i)); i = fin; }
                    // SQLite's NOCASE folds only ASCII letters and counts trailing spaces, so 'Á'
                    // and 'á', or 'a' and 'a ', differ here but match under SQL Server's usual
                    // case-insensitive collations.
                    r.Add(new Token("COLLATE NOCASE", 'w'));
                }
            }
            return r;
        }

        // Una columna DATETIME guarda su texto en la forma en que llegan los parámetros de fecha (yyyy-MM-dd HH:mm:ss[.fff]):
        // como en SQL Server, el literal '2025-01-31' y un parámetro con la misma fecha son iguales.
        void Fechas(string tabla)
        {
            foreach (object[] c in Consulta("PRAGMA table_info([" + tabla + "])", new Dictionary<string, object>(), null).Filas)
            {
                string tipo = Convert.ToString(c[2]).ToUpperInvariant(), v = "NEW.[" + c[1] + "]";
                if (!tipo.Contains("DATE") && !tipo.Contains("TIME")) continue;
                string fecha = "CASE WHEN strftime('%f', " + v + ") LIKE '%.000' THEN datetime(" + v + ") ELSE strftime('%Y-%m-%d %H:%M:%f', " + v + ") END";
                foreach (string evento in new[] { "INSERT", "UPDATE OF [" + c[1] + "]" })
                    NoConsulta("CREATE TRIGGER [__fecha " + tabla + " " + c[1] + " " + evento[0] + "] AFTER " + evento + " ON [" + tabla + "] WHEN typeof(" + v + ") = 'text' AND " +
                        v + " <> " + fecha + " BEGIN UPDATE [" + tabla + "] SET [" + c[1] + "] = " + fecha + " WHERE rowid = NEW.rowid; END");
            }
        }

        // La lista de SELECT: 'alias' = expr pasa a expr AS 'alias'; anota la escala de las columnas decimales.
        static List<Token> Seleccion(List<Token> t, out List<int> escalas)
        {
            escalas = new List<int>();
            int desde = 1;
            if (desde < t.Count && (t[desde].Es("DISTINCT") || t[desde].Es("ALL"))) desde++;
            string limite = null;
            // TOP n becomes LIMIT n at the end of the statement, so after UNION or EXCEPT it
            // limits the whole result, while SQL Server limits only the first SELECT.
            if (desde + 1 < t.Count && t[desde].Es("TOP")) { limite = t[desde + 1].Texto; t.RemoveRange(desde, 2); }
            int hasta = desde, nivel = 0;
            while (hasta < t.Count)
            {
                if (t[hasta].Texto == "(") nivel++;
                if (t[hasta].Texto == ")") nivel--;
                if (nivel == 0 && (t[hasta].Es("FROM") || t[hasta].Es("EXCEPT") || t[hasta].Es("UNION") || t[hasta].Es("WHERE") || t[hasta].Es("ORDER") || t[hasta].Es("GROUP"))) break;
                hasta++;
            }
            List<Token> r = t.Take(desde).ToList();
            bool primero = true;
            foreach (List<Token> item in PartirComas(t, desde, hasta))
            {
                if (!primero) r.Add(new Token(",", 'p'));
                primero = false;
                List<Token> x = item;
                if (x.Count > 2 && x[0].Tipo == 's' && x[1].Texto == "=")
                    x = x.Skip(2).Concat(new[] { new Token("AS", 'w'), x[0] }).ToList();
                int escala = Escala(x, t);
                if (x[x.Count - 1].Texto == "*") escalas = null;
                if (escalas != null) escalas.Add(escala);
                r.AddRange(x);
            }
            r.AddRange(t.Skip(hasta));
            if (limite != null) { r.Add(new Token("LIMIT", 'w')); r.Add(new Token(limite, 'n')); }
            return r;
        }

        // La escala de un elemento de la lista: CONVERT(decimal(p,s), …), un número con punto, o SUM, MIN o MAX de
        // uno de ellos o de la columna que lo lleva como alias en una tabla derivada (como en SQL Server).
        static int Escala(List<Token> x, List<Token> t)
        {
            if (x[0].Tipo == 'n' && x[0].Texto.Contains(".")) return x[0].Texto.Length - x[0].Texto.IndexOf('.') - 1;
            Token k = x[0];
            if (x.Count > 3 && (k.Es("SUM") || k.Es("MIN") || k.Es("MAX")) && x[1].Texto == "(")
            {
                int cierre = Cierre(x, 1);
                if (cierre != 3 && !(cierre == 5 && x[3].Texto == ".")) return -1;
                k = x[cierre - 1];
                for (int j = 0; k.Tipo != 'd' && j + 2 < t.Count; j++)
                    if (t[j].Tipo == 'd' && string.Equals(Nombre(t[t[j + 1].Es("AS") ? j + 2 : j + 1]), Nombre(k), StringComparison.OrdinalIgnoreCase)) k = t[j];
            }
            return k.Tipo == 'd' ? int.Parse(k.Texto.Substring(k.Texto.LastIndexOf(',') + 1).TrimEnd(')', ' ')) : -1;
        }

        // '+' entre textos es concatenación en T-SQL.
        static void Concatenar(List<Token> t)
        {
            for (int i = 1; i + 1 < t.Count; i++)
            {
                if (t[i].Texto != "+") continue;
                // '+' between two text columns or variables stays numeric addition here, while SQL
                // Server concatenates them; only a literal or a FuncionesTexto call beside the
                // sign makes it ||.
                bool texto = t[i - 1].Tipo == 's' || t[i + 1].Tipo == 's' || FuncionesTexto.Any(f => t[i + 1].Es(f));
                if (!texto && t[i - 1].Texto == ")")
                {
                    int nivel = 0;
                    for (int j = i - 1; j >= 0; j--)
                    {
                        if (t[j].Texto == ")") nivel++;
                        if (t[j].Texto == "(" && --nivel == 0) { texto = j > 0 && FuncionesTexto.Any(f => t[j - 1].Es(f)); break; }
                    }
                }
                if (texto) t[i] = new Token("||", 'p');
            }
        }

        // ---------------------------------------------------------------- SQLite

        Resultado Consulta(string sql, Dictionary<string, object> vars, List<int> escalas)
        {
            try
            {
                using (SqliteCommand c = new SqliteCommand(sql, cn))
                {
                    foreach (KeyValuePair<string, object> v in vars)
                        if (System.Text.RegularExpressions.Regex.IsMatch(sql, System.Text.RegularExpressions.Regex.Escape(v.Key) + @"\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                            c.Parameters.Add(new SqliteParameter(v.Key, AValorSqlite(v.Value)));
                    using (SqliteDataReader rd = c.ExecuteReader(NoBrowse ? CommandBehavior.KeyInfo : CommandBehavior.Default))
                    {
                        Resultado r = new Resultado();
                        if (rd.FieldCount == 0)
                        {
                            rd.Close();
                            string verbo = sql.TrimStart().Split(' ')[0].ToUpperInvariant();
                            if (verbo == "INSERT" || verbo == "UPDATE" || verbo == "DELETE")
                                using (SqliteCommand cambios = new SqliteCommand("SELECT changes()", cn)) r.Cuenta = Convert.ToInt64(cambios.ExecuteScalar());
                            return r;
                        }
                        List<object[]> crudas = new List<object[]>();
                        while (rd.Read())
                        {
                            object[] fila = new object[rd.FieldCount];
                            rd.GetValues(fila);
                            crudas.Add(fila);
                        }
                        r.Columnas = Columnas(rd, crudas, escalas);
                        r.Filas = crudas.Select(f => f.Select((v, i) => AValor(v, r.Columnas[i])).ToArray()).ToList();
                        r.Cuenta = r.Filas.Count;
                        return r;
                    }
                }
            }
            catch (SqliteException ex)
            {
                string m = ex.Message;
                // The numbers follow SQL Server but the message stays SQLite's; NOT NULL and CHECK
                // failures, 515 and 547 in SQL Server, come out as 50000.
                int numero = m.Contains("FOREIGN KEY") ? 547 : m.Contains("UNIQUE") || m.Contains("PRIMARY") ? 2627 : m.Contains("no such table") ? 208 : m.Contains("no such column") ? 207 : m.Contains("syntax") ? 102 : 50000;
                throw new ErrorSql(numero, m.Replace("\r", " ").Replace("\n", " "));
            }
        }

        static object AValorSqlite(object v)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            if (v is DateTime) return ((DateTime)v).ToString(((DateTime)v).Millisecond == 0 ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
            if (v is decimal) return (double)(decimal)v;
            if (v is bool) return (bool)v ? 1L : 0L;
            if (v is Guid) return v.ToString();
            return v;
        }

        List<Columna> Columnas(SqliteDataReader rd, List<object[]> filas, List<int> escalas)
        {
            DataTable esquema = NoBrowse ? rd.GetSchemaTable() : null;
            List<Columna> cols = new List<Columna>();
            for (int i = 0; i < rd.FieldCount; i++)
            {
                Columna c = new Columna { Nombre = rd.GetName(i), Escala = escalas != null && i < escalas.Count ? escalas[i] : -1 };
                string decl = "";
                try { decl = (rd.GetDataTypeName(i) ?? "").ToUpperInvariant(); } catch { }
                IEnumerable<object> valores = filas.Select(f => f[i]).Where(v => v != null && !(v is DBNull));
                if (c.Escala >= 0) c.Tipo = 'd';
                else if (decl.Contains("DECIMAL") || decl.Contains("NUMERIC") || decl.Contains("MONEY"))
                {
                    c.Tipo = 'd';
                    int coma = decl.IndexOf(',');
                    c.Escala = coma > 0 ? int.Parse(decl.Substring(coma + 1).Trim(' ', ')')) : decl.Contains("MONEY") ? 4 : 0;
                }
                else if (decl.Contains("DATE") || decl.Contains("TIME")) c.Tipo = 't';
                else if (decl == "BIT") c.Tipo = 'b';
                else if (decl.Contains("BIGINT")) c.Tipo = 'l';
                else if (decl.Contains("INT")) c.Tipo = 'i';
                else if (decl.Contains("REAL") || decl.Contains("FLOA") || decl.Contains("DOUB")) c.Tipo = 'f';
                else if (decl.Contains("CHAR") || decl.Contains("TEXT") || decl.Contains("CLOB")) c.Tipo = 's';
                else if (decl.Contains("BLOB") || decl.Contains("BINARY") || decl.Contains("IMAGE")) c.Tipo = 'x';
                else if (valores.Any(v => v is string)) c.Tipo = 's';
                else if (valores.Any(v => v is byte[])) c.Tipo = 'x';
                else if (valores.Any(v => v is double)) c.Tipo = 'f';
                else if (valores.Any()) c.Tipo = valores.All(v => Convert.ToInt64(v) >= int.MinValue && Convert.ToInt64(v) <= int.MaxValue) ? 'i' : 'l';
                else c.Tipo = 's';
                if (c.Tipo == 'i' && valores.Any(v => v is long && ((long)v > int.MaxValue || (long)v < int.MinValue))) c.Tipo = 'l';
                if (esquema != null)
                {
                    DataRow e = esquema.Rows[i];
                    c.Tabla = e["BaseTableName"] as string;
                    c.ColumnaBase = e["BaseColumnName"] as string;
                    c.EsLlave = e["IsKey"] is bool && (bool)e["IsKey"];
                    c.EsIdentidad = e["IsAutoIncrement"] is bool && (bool)e["IsAutoIncrement"];
                }
                cols.Add(c);
            }
            return cols;
        }

        static object AValor(object v, Columna c)
        {
            if (v == null || v is DBNull) return DBNull.Value;
            try
            {
                switch (c.Tipo)
                {
                    case 'i': return Convert.ToInt32(v, CultureInfo.InvariantCulture);
                    case 'l': return Convert.ToInt64(v, CultureInfo.InvariantCulture);
                    case 'b': return Convert.ToInt64(v, CultureInfo.InvariantCulture) != 0;
                    case 'f': return Convert.ToDouble(v, CultureInfo.InvariantCulture);
                    // The scale is applied only on reading, with Math.Round's default banker's
                    // rounding; SQL Server rounds half away from zero when storing, so 2.345 in a
                    // decimal(10,2) column reads as 2.34 here and 2.35 there.
                    case 'd': return Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), Math.Max(c.Escala, 0)) + new decimal(0, 0, 0, false, (byte)Math.Max(c.Escala, 0));
                    case 't': return v is DateTime ? v : DateTime.Parse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture);
                    case 'x': return v is byte[] ? v : Encoding.UTF8.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture));
                    default: return v is byte[] ? Encoding.UTF8.GetString((byte[])v) : v is double ? ((double)v).ToString("R", CultureInfo.InvariantCulture) : Convert.ToString(v, CultureInfo.InvariantCulture);
                }
            }
            catch (FormatException)
            {
                c.Tipo = 's';
                return Convert.ToString(v, CultureInfo.InvariantCulture);
            }
        }
    }
}
