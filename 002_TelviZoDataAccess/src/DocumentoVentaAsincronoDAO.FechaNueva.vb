' Moves a given date-time five hours earlier, as part of the partial DocumentoVentaAsincronoDAO
' class.
Imports System.Data.SqlClient
Imports Microsoft.Practices.EnterpriseLibrary.Data

Imports TelviZo.BusinessEntities.DocumentoVentaAsincrono_BE
Imports TelviZo.BusinessEntities.TipoCambio_BE
Imports System.Linq.Expressions
Imports TelviZo.BusinessEntities.VariableGlobal
Imports System.Data.Common
Imports SPM
Imports System.Data.SqlServerCe
Imports System.Convert


Partial Public Class DocumentoVentaAsincronoDAO

    Public Function FechaNueva(ByVal Fecha As Date) As Date
        ' Crosses midnight when needed, so 02:00 becomes 21:00 of the previous day, and a result
        ' before Date.MinValue throws ArgumentOutOfRangeException.
        Fecha = Fecha.AddHours(-5)
        Return Fecha


    End Function



#Region "Store Procedures"


#End Region


End Class
