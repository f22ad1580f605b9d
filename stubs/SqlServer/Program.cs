// Sustituto de Microsoft SQL Server (parte 1 de 2): un servidor TDS 7.x en 127.0.0.1 que entiende lo que
// System.Data.SqlClient de Mono envía (PRELOGIN sin cifrado, LOGIN7, lotes SQL y sp_executesql con
// parámetros tipados y de salida) y responde con COLMETADATA, ROW, DONE, RETURNVALUE y ERROR.
// El T-SQL lo ejecuta Motor.cs sobre un archivo SQLite por base de datos.
// Uso: mono SqlServer.exe [puerto=1433] [carpeta de datos=./datos]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SustitutoSqlServer
{
    /// <summary>
    /// Listens only on the loopback address, so unlike SQL Server it cannot be reached from another
    /// machine, and it serves each client connection on its own background thread without any limit
    /// on how many connections it accepts.
    /// </summary>
    class Program
    {
        static void Main(string[] args)
        {
            int puerto = args.Length > 0 ? int.Parse(args[0]) : 1433;
            string carpeta = Path.GetFullPath(args.Length > 1 ? args[1] : "datos");
            Directory.CreateDirectory(carpeta);
            TcpListener escucha = new TcpListener(IPAddress.Loopback, puerto);
            escucha.Start();
            Console.WriteLine("SQL Server (sustituto) en 127.0.0.1," + puerto + ", datos en " + carpeta);
            while (true)
            {
                TcpClient cliente = escucha.AcceptTcpClient();
                Thread hilo = new Thread(() => new Sesion(cliente, carpeta).Atender());
                hilo.IsBackground = true;
                hilo.Start();
            }
        }
    }

    class Parametro
    {
        public string Nombre;
        public object Valor;
        public bool Salida;
        public byte[] TipoInfo;
    }

    class Sesion
    {
        static readonly byte[] Intercalacion = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        readonly TcpClient cliente;
        readonly NetworkStream red;
        readonly string carpeta;
        Motor motor;
        int tamanoPaquete = 4096;

        public Sesion(TcpClient cliente, string carpeta)
        {
            this.cliente = cliente;
            this.carpeta = carpeta;
            red = cliente.GetStream();
        }

        public void Atender()
        {
            try
            {
                byte tipo;
                byte[] datos;
                while (Leer(out tipo, out datos))
                {
                    // Attention (0x06) and transaction-manager (0x0E) requests get only a DONE
                    // token here. SQL Server cancels the running batch on attention and begins or
                    // ends a real transaction on a transaction-manager request. Other packet types
                    // are ignored without any reply.
                    if (tipo == 0x12) Prelogin();
                    else if (tipo == 0x10) Login(datos);
                    else if (tipo == 0x01) Lote(datos);
                    else if (tipo == 0x03) Rpc(datos);
                    else if (tipo == 0x06) { MemoryStream m = new MemoryStream(); Done(new BinaryWriter(m), 0xFD, 0x20, -1); Enviar(m); }
                    else if (tipo == 0x0E) { MemoryStream m = new MemoryStream(); Done(new BinaryWriter(m), 0xFD, 0, -1); Enviar(m); }
                }
            }
            catch (IOException) { }
            catch (Exception ex) { Console.Error.WriteLine(ex); }
            finally
            {
                if (motor != null) motor.Cerrar();
                cliente.Close();
            }
        }

        bool Leer(out byte tipo, out byte[] datos)
        {
            MemoryStream m = new MemoryStream();
            tipo = 0;
            byte[] cab = new byte[8];
            while (true)
            {
                if (!LeerTodo(cab, 8)) { datos = null; return false; }
                tipo = cab[0];
                int largo = (cab[2] << 8) | cab[3];
                byte[] cuerpo = new byte[largo - 8];
                if (!LeerTodo(cuerpo, cuerpo.Length)) { datos = null; return false; }
                m.Write(cuerpo, 0, cuerpo.Length);
                if ((cab[1] & 0x01) != 0) break;
            }
            datos = m.ToArray();
            return true;
        }

        bool LeerTodo(byte[] b, int n)
        {
            int leidos = 0;
            while (leidos < n)
            {
                int r = red.Read(b, leidos, n - leidos);
                if (r <= 0) return false;
                leidos += r;
            }
            return true;
        }

        void Enviar(MemoryStream m)
        {
            byte[] datos = m.ToArray();
            int max = tamanoPaquete - 8, pos = 0, id = 1;
            do
            {
                int n = Math.Min(max, datos.Length - pos);
                bool ultimo = pos + n >= datos.Length;
                byte[] p = new byte[n + 8];
                p[0] = 0x04; p[1] = (byte)(ultimo ? 1 : 0);
                p[2] = (byte)((n + 8) >> 8); p[3] = (byte)((n + 8) & 0xFF);
                // Bytes 4 and 5 of each packet header, the SPID, stay zero here, whereas SQL
                // Server puts the session's process ID there.
                p[6] = (byte)id++;
                Array.Copy(datos, pos, p, 8, n);
                red.Write(p, 0, p.Length);
                pos += n;
            } while (pos < datos.Length);
        }

        void Prelogin()
        {
            // VERSION, ENCRYPTION (2 = no soportado), INSTOPT, THREADID, MARS, fin.
            byte[] opciones = { 0x00, 0, 26, 0, 6, 0x01, 0, 32, 0, 1, 0x02, 0, 33, 0, 1, 0x03, 0, 34, 0, 4, 0x04, 0, 38, 0, 1, 0xFF,
                                 10, 50, 0x06, 0x40, 0, 0, 0x02, 0x00, 0, 0, 0, 0, 0x00 };
            MemoryStream m = new MemoryStream();
            m.Write(opciones, 0, opciones.Length);
            Enviar(m);
        }

        // Texto UCS-2 de LOGIN7 a partir de su par (desplazamiento, caracteres) en la posición dada.
        static string Ucs2(byte[] d, int posicion)
        {
            int desplazamiento = BitConverter.ToUInt16(d, posicion);
            int cuantos = BitConverter.ToUInt16(d, posicion + 2);
            return Encoding.Unicode.GetString(d, desplazamiento, cuantos * 2);
        }

        void Login(byte[] d)
        {
            // The login's user name and password are never read, so every login is accepted. SQL
            // Server checks the credentials and refuses bad ones with error 18456.
            uint version = BitConverter.ToUInt32(d, 4);
            int pedido = BitConverter.ToInt32(d, 8);
            if (pedido >= 512 && pedido <= 32767) tamanoPaquete = pedido;
            string bd = Ucs2(d, 68);
            MemoryStream m = new MemoryStream();
            BinaryWriter w = new BinaryWriter(m);
            try
            {
                motor = new Motor(carpeta, bd);
            }
            catch (Exception ex)
            {
                Error(w, new ErrorSql(4060, "Cannot open database \"" + bd + "\" requested by the login. " + ex.Message));
                Done(w, 0xFD, 0x02, -1);
                Enviar(m);
                return;
            }
            CambioEntorno(w, 1, motor.BaseDatos, "master");
            // LOGINACK
            byte[] programa = Encoding.Unicode.GetBytes("Microsoft SQL Server");
            w.Write((byte)0xAD);
            w.Write((ushort)(1 + 4 + 1 + programa.Length + 4));
            w.Write((byte)1);
            // LOGINACK echoes the TDS version that the client asked for, where SQL Server answers
            // with the version it supports itself.
            w.Write((byte)(version >> 24)); w.Write((byte)((version >> 16) & 0xFF)); w.Write((byte)((version >> 8) & 0xFF)); w.Write((byte)(version & 0xFF));
            w.Write((byte)(programa.Length / 2)); w.Write(programa);
            w.Write(new byte[] { 10, 50, 0x06, 0x40 });
            // intercalación y tamaño de paquete
            w.Write((byte)0xE3); w.Write((ushort)(1 + 1 + 5 + 1)); w.Write((byte)7); w.Write((byte)5); w.Write(Intercalacion); w.Write((byte)0);
            CambioEntorno(w, 4, tamanoPaquete.ToString(), "4096");
            Done(w, 0xFD, 0, -1);
            Enviar(m);
        }

        static void CambioEntorno(BinaryWriter w, byte tipo, string nuevo, string anterior)
        {
            byte[] n = Encoding.Unicode.GetBytes(nuevo), a = Encoding.Unicode.GetBytes(anterior);
            w.Write((byte)0xE3);
            w.Write((ushort)(1 + 1 + n.Length + 1 + a.Length));
            w.Write(tipo);
            w.Write((byte)nuevo.Length); w.Write(n);
            w.Write((byte)anterior.Length); w.Write(a);
        }

        static int SaltarEncabezados(byte[] d)
        {
            // ALL_HEADERS (TDS 7.2 y posteriores)
            return d.Length >= 4 && BitConverter.ToUInt32(d, 0) <= d.Length && BitConverter.ToUInt32(d, 0) >= 4 ? (int)BitConverter.ToUInt32(d, 0) : 0;
        }

        void Lote(byte[] d)
        {
            int inicio = SaltarEncabezados(d);
            string sql = Encoding.Unicode.GetString(d, inicio, d.Length - inicio);
            Responder(sql, new List<Parametro>(), false);
        }

        void Rpc(byte[] d)
        {
            BinaryReader r = new BinaryReader(new MemoryStream(d));
            r.BaseStream.Position = SaltarEncabezados(d);
            ushort largoNombre = r.ReadUInt16();
            string procedimiento;
            // Only procedure ID 10 (sp_executesql) is recognized here. Any other well-known
            // procedure ID becomes "?", while SQL Server runs each of them, for example sp_prepare
            // or sp_execute.
            if (largoNombre == 0xFFFF) procedimiento = r.ReadUInt16() == 10 ? "sp_executesql" : "?";
            else procedimiento = Encoding.Unicode.GetString(r.ReadBytes(largoNombre * 2));
            r.ReadUInt16();
            List<Parametro> ps = new List<Parametro>();
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                Parametro p = new Parametro();
                p.Nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                p.Salida = (r.ReadByte() & 0x01) != 0;
                long desde = r.BaseStream.Position;
                Tipo t = LeerTipo(r);
                p.TipoInfo = d.Skip((int)desde).Take((int)(r.BaseStream.Position - desde)).ToArray();
                p.Valor = LeerValor(r, t);
                ps.Add(p);
            }
            string sql;
            if (procedimiento == "sp_executesql")
            {
                sql = Convert.ToString(ps[0].Valor);
                ps = ps.Skip(2).ToList();
            }
            else
                sql = "EXEC " + procedimiento + " " + string.Join(", ", ps.Select(p => p.Nombre + "=" + p.Nombre + (p.Salida ? " OUTPUT" : "")));
            Responder(sql, ps, true);
        }

        void Responder(string sql, List<Parametro> ps, bool rpc)
        {
            MemoryStream m = new MemoryStream();
            BinaryWriter w = new BinaryWriter(m);
            Dictionary<string, object> vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (Parametro p in ps) vars[p.Nombre] = p.Valor;
            byte fin = rpc ? (byte)0xFF : (byte)0xFD;
            List<Resultado> res;
            try
            {
                res = motor.Ejecutar(sql, vars);
            }
            catch (ErrorSql ex) { res = null; Error(w, ex); }
            catch (Retorno) { res = new List<Resultado>(); }
            catch (Exception ex) { res = null; Error(w, new ErrorSql(50000, ex.Message)); }
            if (res == null) Done(w, fin, 0x02, -1);
            else
            {
                for (int i = 0; i < res.Count; i++)
                {
                    Resultado r = res[i];
                    if (r.Columnas != null) Filas(w, r);
                    bool mas = i < res.Count - 1 || rpc;
                    Done(w, fin, (ushort)(mas ? 0x01 : 0), r.Cuenta, r.Columnas != null ? 0xC1 : 0xC3);
                }
                if (res.Count == 0 && !rpc) Done(w, 0xFD, 0, -1);
            }
            if (rpc)
            {
                w.Write((byte)0x79); w.Write(0);
                for (int i = 0; i < ps.Count; i++)
                {
                    if (!ps[i].Salida) continue;
                    object v = res == null ? null : vars[ps[i].Nombre];
                    w.Write((byte)0xAC); w.Write((ushort)i);
                    w.Write((byte)ps[i].Nombre.Length); w.Write(Encoding.Unicode.GetBytes(ps[i].Nombre));
                    w.Write((byte)0x01); w.Write(0); w.Write((ushort)0x0009);
                    w.Write(ps[i].TipoInfo);
                    EscribirValorSegunTipo(w, ps[i].TipoInfo, v);
                }
                Done(w, 0xFE, (ushort)(res == null ? 0x02 : 0), -1);
            }
            Enviar(m);
        }

        static void Done(BinaryWriter w, byte token, ushort estado, long cuenta, int orden = 0xC1)
        {
            w.Write(token);
            w.Write((ushort)(estado | (cuenta >= 0 ? 0x10 : 0)));
            w.Write((ushort)orden);
            w.Write(cuenta >= 0 ? cuenta : 0L);
        }

        static void Error(BinaryWriter w, ErrorSql ex)
        {
            byte[] msj = Encoding.Unicode.GetBytes(ex.Message), srv = Encoding.Unicode.GetBytes("SUSTITUTO");
            w.Write((byte)0xAA);
            w.Write((ushort)(4 + 1 + 1 + 2 + msj.Length + 1 + srv.Length + 1 + 4));
            w.Write(ex.Numero); w.Write((byte)1); w.Write((byte)16);
            w.Write((ushort)(msj.Length / 2)); w.Write(msj);
            w.Write((byte)(srv.Length / 2)); w.Write(srv);
            w.Write((byte)0);
            w.Write(1);
        }

        // ------------------------------------------------------------ filas

        void Filas(BinaryWriter w, Resultado r)
        {
            w.Write((byte)0x81);
            w.Write((ushort)r.Columnas.Count);
            bool[] largos = new bool[r.Columnas.Count];
            for (int i = 0; i < r.Columnas.Count; i++)
            {
                Columna c = r.Columnas[i];
                w.Write(0);
                w.Write((ushort)(0x0009 | (c.EsIdentidad ? 0x10 : 0)));
                switch (c.Tipo)
                {
                    case 'i': w.Write((byte)0x26); w.Write((byte)4); break;
                    case 'l': w.Write((byte)0x26); w.Write((byte)8); break;
                    case 'b': w.Write((byte)0x68); w.Write((byte)1); break;
                    case 'f': w.Write((byte)0x6D); w.Write((byte)8); break;
                    // Decimal columns are always declared as 17 bytes with precision 38, whatever
                    // precision the source column had.
                    case 'd': w.Write((byte)0x6A); w.Write((byte)17); w.Write((byte)38); w.Write((byte)Math.Max(c.Escala, 0)); break;
                    case 't': w.Write((byte)0x6F); w.Write((byte)8); break;
                    case 'x':
                        largos[i] = r.Filas.Any(f => f[i] is byte[] && ((byte[])f[i]).Length > 8000);
                        w.Write((byte)0xA5); w.Write((ushort)(largos[i] ? 0xFFFF : 8000)); break;
                    default:
                        largos[i] = r.Filas.Any(f => f[i] is string && ((string)f[i]).Length > 4000);
                        w.Write((byte)0xE7); w.Write((ushort)(largos[i] ? 0xFFFF : 8000)); w.Write(Intercalacion); break;
                }
                w.Write((byte)c.Nombre.Length); w.Write(Encoding.Unicode.GetBytes(c.Nombre));
            }
            if (r.Columnas.Any(c => c.Tabla != null))
            {
                List<string> tablas = r.Columnas.Where(c => !string.IsNullOrEmpty(c.Tabla)).Select(c => c.Tabla).Distinct().ToList();
                MemoryStream tm = new MemoryStream();
                BinaryWriter tw = new BinaryWriter(tm);
                foreach (string t in tablas) { tw.Write((byte)1); tw.Write((ushort)t.Length); tw.Write(Encoding.Unicode.GetBytes(t)); }
                w.Write((byte)0xA4); w.Write((ushort)tm.Length); w.Write(tm.ToArray());
                MemoryStream cm = new MemoryStream();
                BinaryWriter cw = new BinaryWriter(cm);
                for (int i = 0; i < r.Columnas.Count; i++)
                {
                    Columna c = r.Columnas[i];
                    int tabla = string.IsNullOrEmpty(c.Tabla) ? 0 : tablas.IndexOf(c.Tabla) + 1;
                    bool otroNombre = tabla > 0 && !string.IsNullOrEmpty(c.ColumnaBase) && c.ColumnaBase != c.Nombre;
                    cw.Write((byte)(i + 1)); cw.Write((byte)tabla);
                    cw.Write((byte)((tabla == 0 ? 0x04 : 0) | (c.EsLlave ? 0x08 : 0) | (otroNombre ? 0x20 : 0)));
                    if (otroNombre) { cw.Write((byte)c.ColumnaBase.Length); cw.Write(Encoding.Unicode.GetBytes(c.ColumnaBase)); }
                }
                w.Write((byte)0xA5); w.Write((ushort)cm.Length); w.Write(cm.ToArray());
            }
            foreach (object[] f in r.Filas)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < f.Length; i++) EscribirValor(w, r.Columnas[i].Tipo, r.Columnas[i].Escala, largos[i], f[i]);
            }
        }

        static void EscribirValor(BinaryWriter w, char tipo, int escala, bool largo, object v)
        {
            bool nulo = v == null || v is DBNull;
            switch (tipo)
            {
                case 'i': if (nulo) w.Write((byte)0); else { w.Write((byte)4); w.Write(Convert.ToInt32(v)); } break;
                case 'l': if (nulo) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToInt64(v)); } break;
                case 'b': if (nulo) w.Write((byte)0); else { w.Write((byte)1); w.Write((byte)(Convert.ToBoolean(v) ? 1 : 0)); } break;
                case 'f': if (nulo) w.Write((byte)0); else { w.Write((byte)8); w.Write(Convert.ToDouble(v)); } break;
                case 'd':
                    if (nulo) { w.Write((byte)0); break; }
                    decimal dec = Math.Round(Convert.ToDecimal(v), Math.Max(escala, 0));
                    for (int k = 0; k < Math.Max(escala, 0); k++) dec *= 10;
                    int[] partes = decimal.GetBits(decimal.Truncate(dec));
                    w.Write((byte)17); w.Write((byte)(dec < 0 ? 0 : 1));
                    w.Write(partes[0]); w.Write(partes[1]); w.Write(partes[2]); w.Write(0);
                    break;
                case 't':
                    if (nulo) { w.Write((byte)0); break; }
                    DateTime f = Convert.ToDateTime(v);
                    w.Write((byte)8);
                    w.Write((int)(f.Date - new DateTime(1900, 1, 1)).TotalDays);
                    w.Write((uint)Math.Round(f.TimeOfDay.TotalMilliseconds * 0.3));
                    break;
                case 'x': Variable(w, largo, nulo ? null : (byte[])v); break;
                default: Variable(w, largo, nulo ? null : Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture))); break;
            }
        }

        static void Variable(BinaryWriter w, bool largo, byte[] b)
        {
            if (!largo) { w.Write((ushort)(b == null ? 0xFFFF : b.Length)); if (b != null) w.Write(b); return; }
            if (b == null) { w.Write(ulong.MaxValue); return; }
            w.Write((ulong)b.Length);
            if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
            w.Write(0);
        }

        // Valor de salida con el mismo tipo con que llegó el parámetro.
        static void EscribirValorSegunTipo(BinaryWriter w, byte[] info, object v)
        {
            Tipo t = LeerTipo(new BinaryReader(new MemoryStream(info)));
            bool nulo = v == null || v is DBNull;
            switch (t.Codigo)
            {
                case 0x26:
                    if (nulo) w.Write((byte)0);
                    else if (t.Largo == 8) { w.Write((byte)8); w.Write(Convert.ToInt64(v)); }
                    else if (t.Largo == 2) { w.Write((byte)2); w.Write(Convert.ToInt16(v)); }
                    else if (t.Largo == 1) { w.Write((byte)1); w.Write(Convert.ToByte(v)); }
                    else { w.Write((byte)4); w.Write(Convert.ToInt32(v)); }
                    break;
                case 0x68: EscribirValor(w, 'b', 0, false, v); break;
                case 0x6D: EscribirValor(w, 'f', 0, false, v); break;
                case 0x6A: case 0x6C: EscribirValor(w, 'd', t.Escala, false, v); break;
                case 0x6F: EscribirValor(w, 't', 0, false, v); break;
                case 0xA5: case 0xAD: EscribirValor(w, 'x', 0, t.Largo == 0xFFFF, v); break;
                default: EscribirValor(w, 's', 0, t.Largo == 0xFFFF, v); break;
            }
        }

        // ------------------------------------------------------------ parámetros de entrada

        class Tipo { public byte Codigo; public int Largo; public byte Escala; }

        static Tipo LeerTipo(BinaryReader r)
        {
            Tipo t = new Tipo { Codigo = r.ReadByte() };
            switch (t.Codigo)
            {
                case 0x26: case 0x68: case 0x6D: case 0x6E: case 0x6F: case 0x24: t.Largo = r.ReadByte(); break;
                case 0x6A: case 0x6C: t.Largo = r.ReadByte(); r.ReadByte(); t.Escala = r.ReadByte(); break;
                case 0x29: case 0x2A: case 0x2B: t.Escala = r.ReadByte(); break;
                case 0xE7: case 0xEF: case 0xA7: case 0xAF: t.Largo = r.ReadUInt16(); r.ReadBytes(5); break;
                case 0xA5: case 0xAD: t.Largo = r.ReadUInt16(); break;
                case 0x63: case 0x23: t.Largo = r.ReadInt32(); r.ReadBytes(5); break;
                case 0x22: t.Largo = r.ReadInt32(); break;
                case 0x30: case 0x32: t.Largo = 1; break;
                case 0x34: t.Largo = 2; break;
                case 0x38: case 0x3A: case 0x7A: t.Largo = 4; break;
                case 0x7F: case 0x3E: case 0x3D: case 0x3C: t.Largo = 8; break;
            }
            return t;
        }

        static object LeerValor(BinaryReader r, Tipo t)
        {
            byte c = t.Codigo;
            if (c == 0xE7 || c == 0xEF || c == 0xA7 || c == 0xAF || c == 0xA5 || c == 0xAD)
            {
                byte[] b;
                if (t.Largo == 0xFFFF)
                {
                    ulong total = r.ReadUInt64();
                    if (total == ulong.MaxValue) return DBNull.Value;
                    MemoryStream m = new MemoryStream();
                    for (int n = r.ReadInt32(); n > 0; n = r.ReadInt32()) m.Write(r.ReadBytes(n), 0, n);
                    b = m.ToArray();
                }
                else
                {
                    ushort n = r.ReadUInt16();
                    if (n == 0xFFFF) return DBNull.Value;
                    b = r.ReadBytes(n);
                }
                if (c == 0xA5 || c == 0xAD) return b;
                return c == 0xE7 || c == 0xEF ? Encoding.Unicode.GetString(b) : Encoding.GetEncoding(1252).GetString(b);
            }
            if (c == 0x63 || c == 0x23 || c == 0x22)
            {
                int n = r.ReadInt32();
                if (n < 0) return DBNull.Value;
                byte[] b = r.ReadBytes(n);
                return c == 0x22 ? (object)b : c == 0x63 ? Encoding.Unicode.GetString(b) : Encoding.GetEncoding(1252).GetString(b);
            }
            int largo = t.Largo;
            if (c == 0x26 || c == 0x68 || c == 0x6D || c == 0x6E || c == 0x6F || c == 0x24 || c == 0x6A || c == 0x6C || c == 0x28 || c == 0x29 || c == 0x2A || c == 0x2B)
                largo = r.ReadByte();
            if (largo == 0 || c == 0x1F) return DBNull.Value;
            byte[] v = r.ReadBytes(largo);
            switch (c)
            {
                case 0x26: case 0x30: case 0x34: case 0x38: case 0x7F:
                    return largo == 1 ? v[0] : largo == 2 ? BitConverter.ToInt16(v, 0) : largo == 4 ? (object)BitConverter.ToInt32(v, 0) : BitConverter.ToInt64(v, 0);
                case 0x68: case 0x32: return v[0] != 0;
                case 0x6D: case 0x3E: case 0x3B: return largo == 4 ? BitConverter.ToSingle(v, 0) : BitConverter.ToDouble(v, 0);
                case 0x6E: case 0x3C: case 0x7A:
                    long dinero = largo == 4 ? BitConverter.ToInt32(v, 0) : ((long)BitConverter.ToInt32(v, 0) << 32) | BitConverter.ToUInt32(v, 4);
                    return dinero / 10000m;
                case 0x6A: case 0x6C:
                    decimal d = new decimal(BitConverter.ToInt32(v, 1), largo > 5 ? BitConverter.ToInt32(v, 5) : 0, largo > 9 ? BitConverter.ToInt32(v, 9) : 0, v[0] == 0, t.Escala);
                    return d;
                case 0x6F: case 0x3D: case 0x3A:
                    if (largo == 4) return new DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2));
                    return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(BitConverter.ToUInt32(v, 4) / 0.3);
                case 0x24: return new Guid(v);
                case 0x28: return new DateTime(1, 1, 1).AddDays(v[0] | (v[1] << 8) | (v[2] << 16));
                case 0x2A:
                    {
                        int lt = largo - 3;
                        long ticks = 0;
                        for (int k = lt - 1; k >= 0; k--) ticks = (ticks << 8) | v[k];
                        for (int k = t.Escala; k < 7; k++) ticks *= 10;
                        int dias = v[lt] | (v[lt + 1] << 8) | (v[lt + 2] << 16);
                        return new DateTime(1, 1, 1).AddDays(dias).AddTicks(ticks);
                    }
            }
            // An input parameter of a type that is not handled above comes back as a Base64 string
            // of its raw bytes. SQL Server would convert it to its real type.
            return Convert.ToBase64String(v);
        }
    }
}
