/*
 * Reports folder and file names of two assemblies, read from their load locations: the one whose
 * code calls these methods, and the one holding this class.
 */
using System.IO;
using System.Reflection;

namespace Funcion
{
    public class Sistema
    {
        public Sistema()
        {
        }

        /// <summary>
        /// Gives the folder of the calling method's assembly, which is the program only when the
        /// caller lives in the executable.
        /// </summary>
        public string AppPath(bool backSlash = false)
        {
            string appPath = Path.GetDirectoryName(System.Reflection.Assembly.GetCallingAssembly().Location);
            // Appends a literal backslash whatever the platform.
            if (backSlash == true) appPath += "\\";
            return appPath;
        }

        public string AppExeName(bool fullPath = false)
        {
            System.IO.FileInfo info;
            string appExeName = System.Reflection.Assembly.GetCallingAssembly().Location;
            info = new System.IO.FileInfo(appExeName);
            // Without fullPath only the name with extension comes back, such as "Tool.dll".
            if (fullPath == true)
            {
                appExeName = info.FullName;
            }
            else
            {
                appExeName = info.Name;
            }
            return appExeName;
        }

        public string DLLPath(bool backSlash = false)
        {
            // Uses the assembly holding this class, so the result doesn't depend on the caller.
            string dllPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
            if (backSlash == true) dllPath += "\\";
            return dllPath;
        }

        public string DLLName(bool fullPath = false)
        {
            System.IO.FileInfo info;
            string dllName = System.Reflection.Assembly.GetExecutingAssembly().Location;
            info = new System.IO.FileInfo(dllName);
            if (fullPath == true)
            {
                dllName = info.FullName;
            }
            else
            {
                dllName = info.Name;
            }
            return dllName;
        }
    }
}
