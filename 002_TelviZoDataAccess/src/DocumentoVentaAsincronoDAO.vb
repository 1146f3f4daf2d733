' Each DocumentoVentaAsincronoDAO instance gets its own private Kardex_BE entity, which the
' constructor creates.
Imports SPM = TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.SqlClient
Imports Utilitarios.BasesDeDatos

Partial Public Class DocumentoVentaAsincronoDAO
    Private BE_Kardex As SPM.Kardex_BE

    Public Sub New()
        ' The field is set as soon as an instance is created.
        BE_Kardex = New TelviZo.BusinessEntities.Kardex_BE
    End Sub

End Class
