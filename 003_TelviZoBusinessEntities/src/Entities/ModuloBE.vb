''' <summary>
''' Holds one record whose Accesos list of Definiciones.eTipoAcceso values stays Nothing until a
''' list is assigned.
''' </summary>
Public Class ModuloBE

    Public Property Accesos As List(Of Definiciones.eTipoAcceso)
    Public Property Codigo As Integer
    Public Property IDModulo As Integer
    Public Property IDPrograma As Integer
    Public Property Programa As String
End Class
