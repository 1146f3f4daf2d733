Imports TelviZo.BusinessEntities
Imports TelviZo.DataAccess

''' <summary>
''' Each method builds a new DAO for its call, so the class holds no state. One instance can serve
''' any number of calls, in any order.
''' </summary>
Public Class DocumentoVentaAsincrono_BL
    Public Function ListarColasFaltante(ByVal prefijo As String) As DataTable
        Return New DocumentoVentaAsincronoDAO().ListarColasFaltante(prefijo)
    End Function

    ''' <summary>
    ''' ColasVentasLocal.Iniciar walks these rows and reads IDTRANSACCION from each one as an
    ''' Integer.
    ''' </summary>
    Public Function ListarVentasCabecera() As DataTable
        Return New DocumentoVentaAsincronoDAO().ListarVentasCabecera()
    End Function

    Public Function ListarVentasLocalesDetalladas(ByVal IdTransaccion As String) As DocumentoVentaAsincrono_BE
        Return New DocumentoVentaAsincronoDAO().ListarVentasLocalesDetalladas(IdTransaccion)
    End Function

    ''' <summary>
    ''' ColasVentasLocal.Iniciar calls this right after it writes the pending QUEUE_MQ row for the
    ''' transaction. It ignores the returned flag.
    ''' </summary>
    Public Function ActualizaFlagGeneracionCola(ByVal IdTransaccion As Integer) As Boolean
        Return New DocumentoVentaAsincronoDAO().ActualizaFlagGeneracionCola(IdTransaccion)
    End Function

    Public Function TraerDataSqlExpress(ByVal valor As String) As DataTable
        Return New DocumentoVentaAsincronoDAO().TraerDataSqlExpress(valor)
    End Function
End Class
