' Declares an empty class with no members or behaviour.
Imports Microsoft.Practices.EnterpriseLibrary.Common.Configuration
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

Public Class Ubigeo

End Class
