// What the Funcion tests share: plain statements through BD.ABD for the master rows that no job
// writes, the next free code of a table, a company of their own, and a watcher that answers the
// message boxes the code shows (MsgBox and MessageBox.Show are modal).
using System;
using System.Data.SqlClient;
using System.Linq;
using System.Threading;
using System.Windows.Forms;

namespace Funcion.Tests
{
    internal static class Datos
    {
        // Message boxes answered so far, and the answer the next ones get (Cancel: just closed).
        public static int Mensajes;
        public static DialogResult Respuesta = DialogResult.Cancel;
        static readonly Thread vigilante = Vigilar();

        static Thread Vigilar()
        {
            // One form made and disposed here first: a watcher that reached Application.OpenForms before any
            // form existed made the first message box fail now and then.
            new Form().Dispose();
            var hilo = new Thread(() =>
            {
                var vistos = new System.Collections.Generic.HashSet<Form>();
                while (true)
                {
                    Thread.Sleep(200);
                    foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    {
                        if (!vistos.Add(f)) continue;     // answered already, still closing
                        Interlocked.Increment(ref Mensajes);
                        DialogResult r = Respuesta;
                        f.BeginInvoke(new Action(() => { if (r == DialogResult.Cancel) f.Close(); else f.DialogResult = r; }));
                    }
                }
            });
            hilo.IsBackground = true;
            hilo.Start();
            return hilo;
        }

        // Runs sql with @p0, @p1... bound to valores and returns the first column of the first row.
        public static object Ejecutar(string sql, params object[] valores)
        {
            var ser = new BD.ABD();
            SqlConnection cnn = ser.Abrir();
            try
            {
                var cmd = new SqlCommand(sql, cnn);
                for (int i = 0; i < valores.Length; i++) cmd.Parameters.AddWithValue("@p" + i, valores[i] ?? DBNull.Value);
                return cmd.ExecuteScalar();
            }
            finally { ser.Cerrar(ref cnn); }
        }

        public static int Contar(string sql, params object[] valores) => Convert.ToInt32(Ejecutar(sql, valores));

        // Runs accion five times on emptied connection pools and gives how many more connections to the database
        // this process holds open after it: five (less any that a garbage collection hands back to the pool) when a
        // job leaves its connection open, no more than the pool keeps (one, two for a job that has two open at
        // once) when it closes it.
        public static int ConexionesDejadas(Action accion)
        {
            SqlConnection.ClearAllPools();
            int antes = ConexionesAbiertas();
            for (int i = 0; i < 5; i++) accion();
            return ConexionesAbiertas() - antes;
        }

        // Established connections to the configured server's port, from the machine's TCP table.
        static int ConexionesAbiertas()
        {
            string origen = new SqlConnectionStringBuilder(System.Configuration.ConfigurationManager.ConnectionStrings["BD"].ConnectionString).DataSource;
            string puerto = ":" + int.Parse(origen.Split(',')[1]).ToString("X4");
            return System.IO.File.ReadAllLines("/proc/net/tcp").Skip(1).Select(l => l.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                .Count(f => f[2].EndsWith(puerto) && f[3] == "01");
        }

        // The next free code of a table, so every test makes rows of its own.
        public static long Nuevo(string tabla, string campo) =>
            Convert.ToInt64(Ejecutar("SELECT ISNULL(MAX(" + campo + "), 0) + 1 FROM " + tabla));
    }

    // A company with one branch, user and currency of its own.
    internal class Empresa
    {
        public readonly long Codigo, Sucursal, Usuario, Moneda;
        public readonly string NumSucursal;

        public Empresa()
        {
            Codigo = Datos.Nuevo("EMPRESA", "CODEMPRESA");
            Datos.Ejecutar("INSERT INTO EMPRESA (CODEMPRESA, NOMFANTASIA) VALUES (@p0, @p1)", Codigo, "EMPRESA " + Codigo);
            Sucursal = Datos.Nuevo("SUCURSAL", "CODSUCURSAL");
            NumSucursal = Sucursal.ToString();
            Datos.Ejecutar("INSERT INTO SUCURSAL (CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES (@p0, @p1, @p2, @p3)",
                Sucursal, NumSucursal, "CENTRAL " + Sucursal, Codigo);
            Usuario = Datos.Nuevo("USUARIO", "CODUSUARIO");
            Datos.Ejecutar("INSERT INTO USUARIO (CODUSUARIO, DESUSUARIO, PASSUSUARIO, NIVELCUENTA, CODSUCURSALPERTENECE, CODEMPRESA) VALUES (@p0, @p1, 'clave', 1, @p2, @p3)",
                Usuario, "USUARIO " + Usuario, Sucursal, Codigo);
            Moneda = Datos.Nuevo("MONEDA", "CODMONEDA");
            Datos.Ejecutar("INSERT INTO MONEDA (CODMONEDA, NUMMONEDA, DESMONEDA, SIMBOLO, DECIMALES, PRIORIDAD, CODEMPRESA) VALUES (@p0, 'GS', 'GUARANIES', 'Gs', 0, 1, @p1)",
                Moneda, Codigo);
        }
    }
}
