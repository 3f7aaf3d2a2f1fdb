' Base class of the classes that keep their own connection (Informes inherits it).
Public Class Conexion
End Class
