' Stand-in for the appSettings section as the .NET Framework keeps it: one collection in memory
' that ConfigurationManager.AppSettings returns on every read and that AppSettings.Set writes to.
' Mono builds a new read-only copy on each read, so app.config declares appSettings with this type.
Imports System.Collections.Specialized

Public Class AppSettingsEnMemoria
    Inherits ConfigurationSection

    Private Valores As NameValueCollection

    <ConfigurationProperty("", IsDefaultCollection:=True)>
    Public ReadOnly Property Settings As KeyValueConfigurationCollection
        Get
            Return CType(MyBase.Item(""), KeyValueConfigurationCollection)
        End Get
    End Property

    Protected Overrides Function GetRuntimeObject() As Object
        SyncLock Me
            If Valores Is Nothing Then
                Valores = New NameValueCollection
                For Each Clave As String In Settings.AllKeys
                    Valores(Clave) = Settings(Clave).Value
                Next
            End If
            Return Valores
        End SyncLock
    End Function

End Class
