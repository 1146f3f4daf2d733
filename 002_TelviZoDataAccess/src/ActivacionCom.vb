' Stand-in for COM class activation by CLSID (the Windows registry), which Mono does not have: its
' Marshal.GetTypeFromCLSID throws PlatformNotSupportedException. Within this library the call
' answers the class of the program that carries that CLSID as its Guid (Excel.Application in
' stubs/OfficeExcel), so Excel_DAO's activation reaches it unchanged; otherwise the runtime's own.
Namespace Global.System.Runtime.InteropServices

    Friend NotInheritable Class Marshal

        Public Shared Function GetTypeFromCLSID(clsid As Guid) As Type
            For Each ensamblado As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                Dim tipos As Type()
                Try
                    tipos = ensamblado.GetTypes()
                Catch ex As Reflection.ReflectionTypeLoadException
                    tipos = ex.Types
                End Try
                For Each tipo As Type In tipos
                    If tipo IsNot Nothing AndAlso tipo.IsClass AndAlso tipo.IsDefined(GetType(GuidAttribute), False) AndAlso tipo.GUID = clsid Then Return tipo
                Next
            Next
            Return Type.GetTypeFromCLSID(clsid)
        End Function

    End Class

End Namespace
