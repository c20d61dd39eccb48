' Keeps one data context per web request in HttpContext items, creating it lazily and reopening
' its connection before handing it to the data classes.
Imports VOL
Imports System.Web

Public Class DalDB

    Const DATACONTEXT_ITEMS_KEY As String = "LinqUtilDataContextKey"

    Private Shared Property InternalDataContext() As EvimailDataContext
        Get
            ' This needs an active HTTP request, because HttpContext.Current is Nothing outside
            ' one.
            Return DirectCast(HttpContext.Current.Items(DATACONTEXT_ITEMS_KEY), EvimailDataContext)
        End Get
        Set(ByVal Value As EvimailDataContext)
            HttpContext.Current.Items(DATACONTEXT_ITEMS_KEY) = Value
        End Set
    End Property

    Friend Shared ReadOnly Property getDb() As EvimailDataContext
        Get
            If InternalDataContext Is Nothing Then
                InternalDataContext = New EvimailDataContext(Config.EvimailContext)
            End If
            ' Only the Closed state is reopened; other connection states pass through as they are.
            If InternalDataContext.Connection.State = Data.ConnectionState.Closed Then
                InternalDataContext.Connection.Open()
            End If
            Return InternalDataContext
        End Get
    End Property

End Class
