Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.SqlCe
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Imports TelviZo.BusinessEntities
Imports Utilitarios.Logger

Partial Public Class Busqueda_Nuevo_DAO
End Class
