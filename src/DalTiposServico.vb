' Typed data access for TiposServico, with all behaviour coming from DalGenerics.
Imports VOL.EvimailContext
Public Class DalTiposServico : Inherits DalGenerics(Of TiposServico)

End Class
