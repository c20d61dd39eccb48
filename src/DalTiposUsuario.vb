' Typed data access for TiposUsuario, with all behaviour coming from DalGenerics.
Imports VOL.EvimailContext
Public Class DalTiposUsuario : Inherits DalGenerics(Of TiposUsuario)

End Class
