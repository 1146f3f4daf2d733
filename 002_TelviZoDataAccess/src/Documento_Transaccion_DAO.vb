' Adds to the partial Documento_Transaccion_DAO class one private Kardex_BE property, created anew
' for every instance.
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Math
Imports TelviZo.BusinessEntities
Imports Utilitarios
Imports Newtonsoft.Json
Partial Public Class Documento_Transaccion_DAO

    ''' <summary>
    ''' The initializer runs before any constructor body, so members in other parts of this partial
    ''' class can use it from construction on.
    ''' </summary>
    Private Property BEConsig As Kardex_BE = New Kardex_BE

End Class
