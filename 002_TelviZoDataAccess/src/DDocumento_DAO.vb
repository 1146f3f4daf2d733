' Reads and writes detail rows of an electronic document through one stored procedure,
' "DDocumento_Mnt", for every operation. GetPropiedades binds every field of a DDocumentoBE as an
' input parameter. Each public function then executes the command as a reader and maps every
' returned row into a new entity with EntityMapper. The functions differ only in the code sent as
' @Tipo, which the procedure uses to pick its branch. All of them share the single SqlDatabase
' held by the instance.
Imports TelviZo.BusinessEntities
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql

Public Class DDocumento_DAO
    ''' <summary>
    ''' Built once per DAO instance from the electronic-invoice connection string, and reused by
    ''' every command this class creates.
    ''' </summary>
    Dim db As New SqlDatabase(General.ConexionFacturaElectronica)

    ''' <summary>
    ''' Adds all 29 input parameters to the given command and returns that same command, so it can
    ''' be passed straight into ExecuteReader. Each call adds a full set, so it should run only once
    ''' per command. The parameter names must match the procedure's declared parameters.
    ''' </summary>
    Public Function GetPropiedades(ByVal cmd As DbCommand, ByVal oEntity As DDocumentoBE) As DbCommand

        db.AddInParameter(cmd, "@IDDetalle", DbType.Int32, oEntity.IDDetalle)
        db.AddInParameter(cmd, "@cOrdenItem", DbType.String, oEntity.cOrdenItem)
        db.AddInParameter(cmd, "@vcDescripcionItem", DbType.String, oEntity.vcDescripcionItem)
        db.AddInParameter(cmd, "@cUnidadMedida", DbType.String, oEntity.cUnidadMedida)
        db.AddInParameter(cmd, "@vcValorUnitario", DbType.Decimal, oEntity.vcValorUnitario)
        db.AddInParameter(cmd, "@vcCantidadItem", DbType.Decimal, oEntity.vcCantidadItem)
        db.AddInParameter(cmd, "@vcValorVentaUnitarioSigv", DbType.Decimal, oEntity.vcValorVentaUnitarioSigv)
        db.AddInParameter(cmd, "@cTipoPrecio", DbType.String, oEntity.cTipoPrecio)
        db.AddInParameter(cmd, "@vcValorVentaItemCigv", DbType.Decimal, oEntity.vcValorVentaItemCigv)
        db.AddInParameter(cmd, "@vcMontoTributoLinea", DbType.Decimal, oEntity.vcMontoTributoLinea)
        db.AddInParameter(cmd, "@vcMontoTributoLinea2", DbType.Decimal, oEntity.vcMontoTributoLinea2)
        db.AddInParameter(cmd, "@cCodigoRazonTributo", DbType.String, oEntity.cCodigoRazonTributo)
        db.AddInParameter(cmd, "@cCodigoTributo", DbType.String, oEntity.cCodigoTributo)
        db.AddInParameter(cmd, "@cNombreTributo", DbType.String, oEntity.cNombreTributo)
        db.AddInParameter(cmd, "@cCodigoTributoInternacional", DbType.String, oEntity.cCodigoTributoInternacional)
        db.AddInParameter(cmd, "@bIndicaDescuentoItem", DbType.Decimal, oEntity.bIndicaDescuentoItem)
        db.AddInParameter(cmd, "@vcMontoDescuentoItem", DbType.Decimal, oEntity.vcMontoDescuentoItem)
        db.AddInParameter(cmd, "@cTipoDocumentoEmisor", DbType.String, oEntity.cTipoDocumentoEmisor)
        db.AddInParameter(cmd, "@cNumeroDocumento", DbType.String, oEntity.cNumeroDocumento)
        db.AddInParameter(cmd, "@cCodigoTributo2", DbType.String, oEntity.cCodigoTributo2)
        db.AddInParameter(cmd, "@cNombreTributo2", DbType.String, oEntity.cNombreTributo2)
        db.AddInParameter(cmd, "@cCodigoTributo3", DbType.String, oEntity.cCodigoTributo3)
        db.AddInParameter(cmd, "@cNombreTributo3", DbType.String, oEntity.cNombreTributo3)
        db.AddInParameter(cmd, "@cCodigoTributoInternacional2", DbType.String, oEntity.cCodigoTributoInternacional2)
        db.AddInParameter(cmd, "@vcMontoTributo2", DbType.Decimal, oEntity.vcMontoTributo2)
        db.AddInParameter(cmd, "@cCodigoTributoInternacional3", DbType.String, oEntity.cCodigoTributoInternacional3)
        db.AddInParameter(cmd, "@vcMontoTributo3", DbType.Decimal, oEntity.vcMontoTributo3)
        ' Carries the entity's TipoConsulta, which tells the stored procedure which operation to
        ' run.
        db.AddInParameter(cmd, "@Tipo", DbType.String, oEntity.TipoConsulta)
        db.AddInParameter(cmd, "@IDDocumento", DbType.Int32, oEntity.IDDocumento)

        Return cmd
    End Function

    ''' <summary>
    ''' Sets no TipoConsulta of its own, so the operation is whatever code the caller already placed
    ''' on the entity.
    ''' </summary>
    Public Function fnGetDDocumento(ByVal oEntity As DDocumentoBE) As List(Of DDocumentoBE)
        Dim cmd As DbCommand = db.GetStoredProcCommand("DDocumento_Mnt")
        Dim lstoEntity As New List(Of DDocumentoBE)
        Try
            Using dr As IDataReader = db.ExecuteReader(GetPropiedades(cmd, oEntity))
                While dr.Read()
                    ' Each row gets a fresh entity. Reusing one object would leave every list item
                    ' pointing at the last row's values. The parameters were already bound, so
                    ' replacing oEntity here does not change what was sent.
                    oEntity = New DDocumentoBE
                    ' For example, if the procedure returns 3 rows, the list ends with 3
                    ' separately filled entities, in reader order.
                    lstoEntity.Add(New EntityMapper(dr, oEntity).FillEntity)
                End While
                dr.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        ' Returns an empty list, not Nothing, when the procedure returns no rows.
        Return lstoEntity
    End Function

    Public Function fnInsUpdDDocumento(ByVal oEntity As DDocumentoBE) As List(Of DDocumentoBE)
        Dim cmd As DbCommand = db.GetStoredProcCommand("DDocumento_Mnt")
        ' Forces operation code "02" before binding, overriding whatever TipoConsulta the caller
        ' set.
        oEntity.TipoConsulta = "02"
        Dim lstoEntity As New List(Of DDocumentoBE)
        Try
            Using dr As IDataReader = db.ExecuteReader(GetPropiedades(cmd, oEntity))
                While dr.Read()
                    oEntity = New DDocumentoBE
                    lstoEntity.Add(New EntityMapper(dr, oEntity).FillEntity)
                End While
                dr.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        ' Holds whatever rows the procedure returns for code "02", which may be none.
        Return lstoEntity
    End Function

    Public Function fnDelDDocumento(ByVal oEntity As DDocumentoBE) As List(Of DDocumentoBE)
        Dim cmd As DbCommand = db.GetStoredProcCommand("DDocumento_Mnt")
        ' Forces operation code "03" before binding. The rows returned, if any, are mapped the
        ' same way as in the other functions.
        oEntity.TipoConsulta = "03"
        Dim lstoEntity As New List(Of DDocumentoBE)
        Try
            Using dr As IDataReader = db.ExecuteReader(GetPropiedades(cmd, oEntity))
                While dr.Read()
                    oEntity = New DDocumentoBE
                    lstoEntity.Add(New EntityMapper(dr, oEntity).FillEntity)
                End While
                dr.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return lstoEntity
    End Function

    Public Function fnResDDocumento(ByVal oEntity As DDocumentoBE) As List(Of DDocumentoBE)
        Dim cmd As DbCommand = db.GetStoredProcCommand("DDocumento_Mnt")
        ' Forces operation code "09" before binding. The result shape depends entirely on what the
        ' procedure returns for that code.
        oEntity.TipoConsulta = "09"
        Dim lstoEntity As New List(Of DDocumentoBE)
        Try
            Using dr As IDataReader = db.ExecuteReader(GetPropiedades(cmd, oEntity))
                While dr.Read()
                    oEntity = New DDocumentoBE
                    lstoEntity.Add(New EntityMapper(dr, oEntity).FillEntity)
                End While
                dr.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        ' Like the other functions, errors from execution or mapping propagate to the caller.
        Return lstoEntity
    End Function

End Class
