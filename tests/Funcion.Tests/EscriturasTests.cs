/*
 * Exercises the writing jobs of Funcion. These are a raw statement batch, clearing the priority of
 * a table's rows, adding systems and modules with their permission flags, and running a script
 * file found beside the library. Each test makes its own company through Empresa and reads the
 * results back with Datos. The Datos watcher answers the message boxes the jobs show. The script
 * test sets the watcher's Respuesta to No and then Yes before putting Cancel back.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Xunit;

namespace Funcion.Tests
{
    // Writes: Insertar, EstablerPrioridad, InsertarSistemas/SistemasExiste, InsertarModulo/ModulosExiste, ModificarModulos, EjecutarScript.
    public class EscriturasTests
    {
        readonly Empresa emp = new Empresa();
        readonly Funcion fn = new Funcion();

        [Fact]
        public void Insertar_EjecutaLaSentenciaYConfirma()
        {
            long cod = Datos.Nuevo("TIPOCLIENTE", "CODTIPOCLIENTE");
            Assert.True(fn.Insertar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, NUMTIPOCLIENTE, DESTIPOCLIENTE, CODEMPRESA) VALUES (" + cod + ", 'T1', 'CONTADO', " + emp.Codigo + ")"));
            Assert.Equal("CONTADO", Datos.Ejecutar("SELECT DESTIPOCLIENTE FROM TIPOCLIENTE WHERE CODTIPOCLIENTE = @p0", cod));
        }

        [Fact]
        public void Insertar_ConUnError_AvisaYDeshaceTodoElLote()
        {
            long cod = Datos.Nuevo("TIPOCLIENTE", "CODTIPOCLIENTE");
            int antes = Datos.Mensajes;
            // The batch is a valid insert followed by one into a missing table. False, one message
            // box and no row for the company together show that the first insert was undone as
            // well.
            Assert.False(fn.Insertar("INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, CODEMPRESA) VALUES (" + cod + ", " + emp.Codigo + ") INSERT INTO NO_EXISTE (A) VALUES (1)"));
            Assert.Equal(antes + 1, Datos.Mensajes);
            Assert.Equal(0, Datos.Contar("SELECT COUNT(*) FROM TIPOCLIENTE WHERE CODEMPRESA = @p0", emp.Codigo));
        }

        [Fact]
        public void EstablerPrioridad_QuitaLaPrioridadATodasLasFilasDeLaEmpresa()
        {
            var otra = new Empresa();
            Datos.Ejecutar("INSERT INTO MONEDA (CODMONEDA, DESMONEDA, PRIORIDAD, CODEMPRESA) VALUES (@p0, 'DOLARES', 1, @p1)", Datos.Nuevo("MONEDA", "CODMONEDA"), emp.Codigo);
            // Two seconds of slack on each side of the call bound the FECGRA stamp that the job
            // writes.
            DateTime antes = DateTime.Now.AddSeconds(-2);
            Assert.True(fn.EstablerPrioridad("MONEDA", (int)emp.Usuario, emp.Codigo.ToString()));
            // The GUARANIES row made by Empresa plus the DOLARES row give two rows, both left at
            // priority 0 and stamped with the user passed in.
            Assert.Equal(2, Datos.Contar("SELECT COUNT(*) FROM MONEDA WHERE CODEMPRESA = @p0 AND PRIORIDAD = 0 AND CODUSUARIO = @p1", emp.Codigo, emp.Usuario));
            Assert.InRange((DateTime)Datos.Ejecutar("SELECT MIN(FECGRA) FROM MONEDA WHERE CODEMPRESA = @p0", emp.Codigo), antes, DateTime.Now.AddSeconds(2));
            // The other company's currency keeps priority 1, so only rows of the company passed in
            // are touched. Contar reads that PRIORIDAD value as its number.
            Assert.Equal(1, Datos.Contar("SELECT PRIORIDAD FROM MONEDA WHERE CODEMPRESA = @p0", otra.Codigo));
        }

        [Fact]
        public void InsertarSistemas_ConElCodigoSiguiente_YSistemasExiste()
        {
            // Read before the insert, this is the code the new row is expected to get.
            long siguiente = Datos.Nuevo("SISTEMAS", "CODSISTEMAS");
            string nombre = "VENTAS " + emp.Codigo;
            Assert.False(fn.SistemasExiste(nombre, emp.Codigo));
            Assert.True(fn.InsertarSistemas(emp.Usuario, emp.Codigo, "S" + emp.Codigo, nombre));
            Assert.Equal(nombre, Datos.Ejecutar("SELECT DESSISTEMAS FROM SISTEMAS WHERE CODSISTEMAS = @p0 AND CODEMPRESA = @p1 AND CODUSUARIO = @p2 AND NUMSISTEMAS = @p3 AND FECGRA IS NOT NULL",
                siguiente, emp.Codigo, emp.Usuario, "S" + emp.Codigo));
            Assert.True(fn.SistemasExiste(nombre, emp.Codigo));
            // A pattern with % is found as well, so the name is matched as a pattern and not only
            // exactly.
            Assert.True(fn.SistemasExiste("VENTAS%", emp.Codigo));
            Assert.False(fn.SistemasExiste(nombre, new Empresa().Codigo));
        }

        [Fact]
        public void InsertarYModificarModulos_GuardanElModuloYSusPermisos()
        {
            long sis = Datos.Nuevo("SISTEMAS", "CODSISTEMAS");
            long mod = Datos.Nuevo("MODULOS", "CODMODULO");
            Assert.False(fn.ModulosExiste(mod, sis, emp.Codigo));
            Assert.True(fn.InsertarModulo(mod, sis, "CLIENTES", emp.Usuario, emp.Codigo));
            Assert.True(fn.ModulosExiste(mod, sis, emp.Codigo));
            // The same module code under another system is not found, so a module is identified by
            // both codes.
            Assert.False(fn.ModulosExiste(mod, sis + 1, emp.Codigo));
            Assert.Equal("CLIENTES", Datos.Ejecutar("SELECT DESMODULO FROM MODULOS WHERE CODMODULO = @p0 AND CODSISTEMAS = @p1 AND USUARIO = @p2 AND FECGRA IS NOT NULL", mod, sis, emp.Usuario));
            // The nine flags after the user land in SELECT, INSERT, UPDATE, DELETE, PRINT,
            // VENCIDAS, LIMITECREDITO, DESC and ANULAR, in that order, as the count below checks.
            Assert.True(fn.ModificarModulos(mod, sis, emp.Usuario, 1, 0, 1, 0, 1, 0, 1, 0, 1, emp.Codigo));
            Assert.Equal(1, Datos.Contar("SELECT COUNT(*) FROM MODULOS WHERE CODMODULO = @p0 AND [SELECT] = 1 AND [INSERT] = 0 AND [UPDATE] = 1 AND [DELETE] = 0 AND [PRINT] = 1 AND VENCIDAS = 0 AND LIMITECREDITO = 1 AND [DESC] = 0 AND ANULAR = 1", mod));
            Assert.False(fn.InsertarModulo(mod, sis, null, emp.Usuario, long.MaxValue));   // a code too long for the column: nothing is written
            Assert.Equal(1, Datos.Contar("SELECT COUNT(*) FROM MODULOS WHERE CODMODULO = @p0", mod));
        }

        [Fact]
        public void EjecutarScript_ConSi_EjecutaElScriptYLoBorra_ConNoLoDeja()
        {
            // The job looks for SCRIPT.SQL in the folder DLLPath gives.
            string script = Path.Combine(new Sistema().DLLPath(), "SCRIPT.SQL");
            long cod = Datos.Nuevo("TIPOCLIENTE", "CODTIPOCLIENTE");
            File.WriteAllText(script, "INSERT INTO TIPOCLIENTE (CODTIPOCLIENTE, NUMTIPOCLIENTE, CODEMPRESA) VALUES (" + cod + ", 'S1', " + emp.Codigo + ")\r\n" +
                "UPDATE TIPOCLIENTE SET DESTIPOCLIENTE = 'DEL SCRIPT' WHERE CODTIPOCLIENTE = " + cod + "\r\n");
            bool quedo = true;
            try
            {
                // Answering No leaves the file where it is and runs none of its statements.
                Datos.Respuesta = DialogResult.No;
                Assert.False(fn.EjecutarScript());
                Assert.True(File.Exists(script));
                Assert.Equal(0, Datos.Contar("SELECT COUNT(*) FROM TIPOCLIENTE WHERE CODEMPRESA = @p0", emp.Codigo));
                Datos.Respuesta = DialogResult.Yes;
                Assert.True(fn.EjecutarScript());
            }
            finally
            {
                // This restores the default answer and removes the file even when an assert fails,
                // so later tests see neither. quedo records whether the Yes run had already
                // deleted the file.
                Datos.Respuesta = DialogResult.Cancel;
                quedo = File.Exists(script);
                File.Delete(script);
            }
            Assert.False(quedo);
            Assert.Equal("DEL SCRIPT", Datos.Ejecutar("SELECT DESTIPOCLIENTE FROM TIPOCLIENTE WHERE CODTIPOCLIENTE = @p0 AND CODEMPRESA = @p1", cod, emp.Codigo));
            Assert.False(fn.EjecutarScript());      // no script: nothing to do
        }
    }
}
