' Reads and writes HDocumento records, mostly through the one stored procedure HDocumento_Mnt,
' whose operation is picked by the @Tipo parameter. GetPropiedades binds every entity field to a
' command. The list methods then run the procedure as a reader and map each row into a new entity
' with EntityMapper. The insert/update method instead returns an open transaction, so the caller
' owns its commit or rollback and the still-open connection. A plain SQL query reads three columns
' of one document by id, and every method shares the single SqlDatabase field.
Imports System.Data.Common
Imports TelviZo.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data.SqlClient


Public Class HDocumento_DAO
    ''' <summary>
    ''' Built once per DAO instance from the electronic-invoice connection setting, and used by
    ''' every method for commands, connections and execution.
    ''' </summary>
    Private db As New SqlDatabase(BusinessEntities.General.ConexionFacturaElectronica)

#Region "HDocumento PROGRAMADOR"

    ''' <summary>
    ''' Adds one input parameter per entity property and returns the same command, so callers can
    ''' pass the call straight into ExecuteReader. Each call adds the full set again, so call it
    ''' only once per command.
    ''' </summary>
    Public Function GetPropiedades(ByVal cmd As DbCommand, ByVal oEntity As BusinessEntities.HDocumentoBE) As DbCommand
        db.AddInParameter(cmd, "@IDDocumento", DbType.Int32, oEntity.IDDocumento)
        db.AddInParameter(cmd, "@cFechaEmision", DbType.String, oEntity.cFechaEmision)
        db.AddInParameter(cmd, "@vcFirmaDigital", DbType.String, oEntity.vcFirmaDigital)
        db.AddInParameter(cmd, "@vcFR_SIG", DbType.String, oEntity.vcFR_SIG)
        db.AddInParameter(cmd, "@vcRazonSocialEmisor", DbType.String, oEntity.vcRazonSocialEmisor)
        db.AddInParameter(cmd, "@vcNombreComercialEmisor", DbType.String, oEntity.vcNombreComercialEmisor)
        db.AddInParameter(cmd, "@cRucEmisor", DbType.String, oEntity.cRucEmisor)
        db.AddInParameter(cmd, "@cTipoDocumentoEmisor", DbType.String, oEntity.cTipoDocumentoEmisor)
        db.AddInParameter(cmd, "@cNumeroDocumento", DbType.String, oEntity.cNumeroDocumento)
        db.AddInParameter(cmd, "@cCodigoTipoNota", DbType.String, oEntity.cCodigoTipoNota)
        db.AddInParameter(cmd, "@vcRucAdquiriente", DbType.String, oEntity.vcRucAdquiriente)
        db.AddInParameter(cmd, "@cTipoDocumentoAdquiriente", DbType.String, oEntity.cTipoDocumentoAdquiriente)
        db.AddInParameter(cmd, "@vcRazonSocialAdquiriente", DbType.String, oEntity.vcRazonSocialAdquiriente)
        db.AddInParameter(cmd, "@vcMotivoSustento", DbType.String, oEntity.vcMotivoSustento)
        db.AddInParameter(cmd, "@cCodigoTipoMontoGravado", DbType.String, oEntity.cCodigoTipoMontoGravado)
        db.AddInParameter(cmd, "@vcMontoGravado", DbType.String, oEntity.vcMontoGravado)
        db.AddInParameter(cmd, "@cCodigoTipoMontoInafecto", DbType.String, oEntity.cCodigoTipoMontoInafecto)
        db.AddInParameter(cmd, "@vcMontoInafecto", DbType.String, oEntity.vcMontoInafecto)
        db.AddInParameter(cmd, "@cCodigoTipoMontoExonerado", DbType.String, oEntity.cCodigoTipoMontoExonerado)
        db.AddInParameter(cmd, "@vcMontoExonerado", DbType.String, oEntity.vcMontoExonerado)
        db.AddInParameter(cmd, "@cCodigoTipoMontoGratuito", DbType.String, oEntity.cCodigoTipoMontoGratuito)
        db.AddInParameter(cmd, "@vcMontoGratuito", DbType.String, oEntity.vcMontoGratuito)
        db.AddInParameter(cmd, "@vcImporteTotal", DbType.String, oEntity.vcImporteTotal)
        db.AddInParameter(cmd, "@vcSerieNumeroDocumentoModifica", DbType.String, oEntity.vcSerieNumeroDocumentoModifica)
        db.AddInParameter(cmd, "@vcTipoDocumentoModifica", DbType.String, oEntity.vcTipoDocumentoModifica)
        db.AddInParameter(cmd, "@cTipoMoneda", DbType.String, oEntity.cTipoMoneda)
        db.AddInParameter(cmd, "@cVersionUBL", DbType.String, oEntity.cVersionUBL)
        db.AddInParameter(cmd, "@cVersionEstructuraDocumento", DbType.String, oEntity.cVersionEstructuraDocumento)
        db.AddInParameter(cmd, "@cEstado", DbType.String, oEntity.cEstado)
        db.AddInParameter(cmd, "@cCodigoRespuesta", DbType.String, oEntity.cCodigoRespuesta)
        db.AddInParameter(cmd, "@vcMensajeRespuesta", DbType.String, oEntity.vcMensajeRespuesta)
        ' These dates go in as DateTime; fnDelHDocumento and fnResDDocumento fill all three with
        ' Date.Now before binding.
        db.AddInParameter(cmd, "@dtFechaCreacion", DbType.DateTime, oEntity.dtFechaCreacion)
        db.AddInParameter(cmd, "@dtFechaProceso", DbType.DateTime, oEntity.dtFechaProceso)
        db.AddInParameter(cmd, "@dtFechaEnvioEMail", DbType.DateTime, oEntity.dtFechaEnvioEMail)
        db.AddInParameter(cmd, "@vcNomArchivo", DbType.String, oEntity.vcNomArchivo)
        db.AddInParameter(cmd, "@cEstadoArchivo", DbType.String, oEntity.cEstadoArchivo)
        db.AddInParameter(cmd, "@cCodigoResultado", DbType.String, oEntity.cCodigoResultado)
        db.AddInParameter(cmd, "@vcDetalleResultado", DbType.String, oEntity.vcDetalleResultado)
        db.AddInParameter(cmd, "@vcDireccionAdquiriente", DbType.String, oEntity.vcDireccionAdquiriente)
        db.AddInParameter(cmd, "@vcOtrosCargos", DbType.String, oEntity.vcOtrosCargos)
        db.AddInParameter(cmd, "@cCodigoTipoMontoDescuento", DbType.String, oEntity.cCodigoTipoMontoDescuento)
        db.AddInParameter(cmd, "@vcMontoDescuento", DbType.String, oEntity.vcMontoDescuento)
        db.AddInParameter(cmd, "@cUbigeo", DbType.String, oEntity.cUbigeo)
        db.AddInParameter(cmd, "@cCorreo", DbType.String, oEntity.cCorreo)
        db.AddInParameter(cmd, "@cResumen", DbType.String, oEntity.cResumen)
        db.AddInParameter(cmd, "@cAnulado", DbType.String, oEntity.cAnulado)
        db.AddInParameter(cmd, "@nTipCam", DbType.Decimal, oEntity.nTipCam)
        ' @Tipo comes from TipoConsulta and chooses the procedure's operation: fnInsUpdHDocumento
        ' forces "02", fnDelHDocumento "03" and fnResDDocumento "09".
        db.AddInParameter(cmd, "@Tipo", DbType.String, oEntity.TipoConsulta)
        db.AddInParameter(cmd, "@Porc_Impuesto", DbType.String, oEntity.Porc_Impuesto)
        Return cmd
    End Function

    ''' <summary>
    ''' Unlike the other wrappers, this sends whatever TipoConsulta the caller already set, so the
    ''' caller decides the operation.
    ''' </summary>
    Public Function fnGetHDocumento(ByVal oEntity As BusinessEntities.HDocumentoBE) As List(Of BusinessEntities.HDocumentoBE)
        Dim cmd As DbCommand = db.GetStoredProcCommand("HDocumento_Mnt")
        Dim oList As New List(Of BusinessEntities.HDocumentoBE)
        Try
            Using dr As IDataReader = db.ExecuteReader(GetPropiedades(cmd, oEntity))
                While dr.Read
                    ' A new instance for every row keeps list elements distinct; reassigning the
                    ' ByVal reference leaves the caller's object untouched from here on.
                    oEntity = New BusinessEntities.HDocumentoBE
                    oList.Add(New EntityMapper(dr, oEntity).FillEntity)
                End While
                dr.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oList
    End Function

    ''' <summary>
    ''' Opens its own connection and transaction instead of letting the library manage one. It also
    ''' overwrites the caller's TipoConsulta with "02".
    ''' </summary>
    Public Function fnInsUpdHDocumento(ByVal oEntity As BusinessEntities.HDocumentoBE) As DbTransaction
        Dim cnx As DbConnection = db.CreateConnection()
        cnx.Open()
        Dim tx As DbTransaction = cnx.BeginTransaction
        Dim cmd As DbCommand = db.GetStoredProcCommand("HDocumento_Mnt")
        ' The command must share the transaction's connection, and the transaction must be set
        ' too, or SqlClient refuses to execute it.
        cmd.Connection = cnx
        oEntity.TipoConsulta = "02"
        GetPropiedades(cmd, oEntity)
        cmd.Transaction = tx
        Try
            db.ExecuteNonQuery(cmd, tx)
        Catch ex As Exception
            ' Closing the connection also rolls back its open transaction.
            cnx.Close()
            Throw ex
        End Try
        ' The transaction returns uncommitted with its connection still open; it is released only
        ' when the caller finishes the transaction and closes that connection.
        Return tx
    End Function

    ''' <summary>
    ''' Sends operation "03" and stamps the caller's entity with the current time in cFechaEmision
    ''' and all three date fields, replacing any values it held.
    ''' </summary>
    Public Function fnDelHDocumento(ByVal oEntity As BusinessEntities.HDocumentoBE) As List(Of BusinessEntities.HDocumentoBE)
        Dim cmd As DbCommand = db.GetStoredProcCommand("HDocumento_Mnt")
        oEntity.TipoConsulta = "03"
        ' CStr formats the date with the current culture, so the text sent depends on the
        ' machine's settings.
        oEntity.cFechaEmision = CStr(Date.Now)
        oEntity.dtFechaCreacion = Date.Now
        oEntity.dtFechaEnvioEMail = Date.Now
        oEntity.dtFechaProceso = Date.Now
        Dim oList As New List(Of BusinessEntities.HDocumentoBE)
        Try
            ' The procedure's result rows, if any, are mapped just as in fnGetHDocumento.
            Using dr As IDataReader = db.ExecuteReader(GetPropiedades(cmd, oEntity))
                While dr.Read
                    oEntity = New BusinessEntities.HDocumentoBE
                    oList.Add(New EntityMapper(dr, oEntity).FillEntity)
                End While
                dr.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oList
    End Function

    ''' <summary>
    ''' Same pattern as fnDelHDocumento, with operation "09" and the same overwrite of the caller's
    ''' date fields.
    ''' </summary>
    Public Function fnResDDocumento(ByVal oEntity As BusinessEntities.HDocumentoBE) As List(Of BusinessEntities.HDocumentoBE)
        Dim cmd As DbCommand = db.GetStoredProcCommand("HDocumento_Mnt")
        oEntity.TipoConsulta = "09"
        oEntity.cFechaEmision = CStr(Date.Now)
        oEntity.dtFechaCreacion = Date.Now
        oEntity.dtFechaEnvioEMail = Date.Now
        oEntity.dtFechaProceso = Date.Now
        Dim oList As New List(Of BusinessEntities.HDocumentoBE)
        Try
            Using dr As IDataReader = db.ExecuteReader(GetPropiedades(cmd, oEntity))
                While dr.Read
                    oEntity = New BusinessEntities.HDocumentoBE
                    oList.Add(New EntityMapper(dr, oEntity).FillEntity)
                End While
                dr.Close()
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return oList
    End Function

#End Region

    ''' <summary>
    ''' Any failure, such as a non-numeric id, is swallowed by the empty Catch. The caller then gets
    ''' an HDocumentoBE with none of the three fields set.
    ''' </summary>
    Public Function traerHDocumento(ByVal idDocumento As String) As BusinessEntities.HDocumentoBE
        ' ISNULL already turns null ticket and cancelled values into '0' in SQL, so the later
        ' DBNull checks only take effect for cNumeroDocumento.
        Dim strquery As String = "select ISNULL(cTicketSunat,'0') as cTicketSunat, ISNULL(cAnulado, '0') as cAnulado, cNumeroDocumento from HDocumento where IDDocumento =@1"
        Dim instDoc As New BusinessEntities.HDocumentoBE
        Dim cmd As DbCommand = db.GetSqlStringCommand(strquery)
        cmd.Parameters.Add(New SqlParameter("@1", SqlDbType.Int))
        ' The string id goes into an Int parameter and is converted only when the command runs.
        cmd.Parameters("@1").Value = idDocumento
        Try
            ' CommandTimeout is in seconds, so this value means the query is, in practice, never
            ' timed out.
            cmd.CommandTimeout = 100000000
            Using dr As DbDataReader = db.ExecuteReader(cmd)
                ' With no rows the fields keep their defaults. With several rows each one
                ' overwrites the previous, so the last row read wins.
                If dr.HasRows Then
                    While dr.Read
                        ' IIf evaluates both branches and returns Object. The result is converted
                        ' implicitly to the property's type, with "0" standing in for null.
                        instDoc.cAnulado = IIf(IsDBNull(dr("cAnulado")), "0", dr("cAnulado"))
                        instDoc.cTicketSunat = IIf(IsDBNull(dr("cTicketSunat")), "0", dr("cTicketSunat"))
                        instDoc.cNumeroDocumento = IIf(IsDBNull(dr("cNumeroDocumento")), "0", dr("cNumeroDocumento"))
                    End While
                End If
            End Using
        Catch

        End Try
        ' One entity is always returned, never Nothing, whether or not the query succeeded.
        Return instDoc
    End Function

End Class
