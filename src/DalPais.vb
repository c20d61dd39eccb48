''' <summary>
''' Adds nothing to DalGenerics, so Pai rows use only the inherited operations.
''' </summary>
Public Class DalPais
    Inherits DalGenerics(Of VOL.EvimailContext.Pai)


End Class
