Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports System.Data.Common
Imports TelviZo.BusinessEntities

Public Class Auditoria_Estado_DAO

    ''' <summary>
    ''' Inserts one auditoria_estados row with the id and label taken from BE. It returns True only
    ''' when the database reports exactly one affected row, and False for any other count. The
    ''' Auditoria_Estados_N methods call it only after Contar_Registro has found no row for that id.
    ''' </summary>
    Public Shared Function Nuevo(BE As Auditoria_Estado_BE) As Boolean
        Dim DB As New SqlDatabase(General.Conexion)
        Dim strComando As String = ""
        Dim cmd As DbCommand
        Try
            ' The id is spliced into the text as a quoted literal, while the label travels as the
            ' @estado parameter; for IdEstado 4 the statement reads VALUES ('4',@estado).
            strComando = "INSERT INTO auditoria_estados (idestado,estado) VALUES ('" & BE.IdEstado & "',@estado)"

            cmd = DB.GetSqlStringCommand(strComando)
            ' If() turns a Nothing label into an empty string, so a missing Estado is written as
            ' '' in the estado column.
            DB.AddInParameter(cmd, "@estado", DbType.String, If(BE.Estado, ""))
            ' CommandTimeout is measured in seconds, and this large value replaces the 30-second
            ' ADO.NET default; every command in both classes sets the same value.
            cmd.CommandTimeout = 100000000
            If DB.ExecuteNonQuery(cmd) = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' The rethrow keeps only the message, so callers receive a plain Exception and lose
            ' the original type, such as SqlException, along with its error number.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns how many auditoria_estados rows carry the given id, so 0 means absent and anything
    ''' above 0 sends the Auditoria_Estados_N methods to Actualiza. COUNT without GROUP BY always
    ''' yields one value, even for an unknown id.
    ''' </summary>
    Public Shared Function Contar_Registro(ByVal IdEstado As Integer) As Integer
        Dim strComando As String
        strComando = "SELECT COUNT(idestado) FROM auditoria_estados WHERE idestado='" & IdEstado & "' "
        Dim DB As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = DB.GetSqlStringCommand(strComando)
        Dim Total As Integer
        Try
            cmd.CommandTimeout = 100000000
            ' ExecuteScalar returns an Object, which VB converts implicitly to Integer; a failure
            ' in the query or in that conversion is rewrapped below.
            Total = DB.ExecuteScalar(cmd)
            Return Total
        Catch ex As Exception

            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the label of the row whose idestado equals BE.IdEstado and reports True only when
    ''' exactly one row was affected.
    ''' </summary>
    Public Shared Function Actualiza(BE As Auditoria_Estado_BE) As Boolean
        ' Starts False and is set only when one row changed, so zero matching rows, or more than
        ' one, fall through to the final Return with False.
        Dim Estado_actualizado As Boolean
        Dim strComando As String = ""
        Dim DB As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand
        Try
            ' Same literal-plus-parameter shape as the insert: IdEstado 9 gives WHERE
            ' idestado='9', with the new label bound to @estado.
            strComando = "UPDATE auditoria_estados SET estado=@estado WHERE idestado='" & BE.IdEstado & "'"
            cmd = DB.GetSqlStringCommand(strComando)
            DB.AddInParameter(cmd, "@estado", DbType.String, If(BE.Estado, ""))
            cmd.CommandTimeout = 100000000
            ' SQL Server counts a matched row even when the same label is written back, so
            ' rerunning a seeding method on an unchanged row still yields True.
            If DB.ExecuteNonQuery(cmd) = 1 Then
                Estado_actualizado = True
                Return Estado_actualizado
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Estado_actualizado
    End Function

    ''' <summary>
    ''' Ensures that state 1 exists with label CREACION. Contar_Registro decides between Actualiza,
    ''' when the id is already present, and Nuevo, when it is not, so a repeated call updates the
    ''' existing row instead of adding another. Every other Auditoria_Estados_N method repeats this
    ''' sequence with its own id and label.
    ''' </summary>
    Public Shared Function Auditoria_Estados_1() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 1
            BE.Estado = "CREACION"
            ' The count and the write are separate commands with no transaction spanning them; the
            ' result is whatever Actualiza or Nuevo returned.
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If

            Return regexito
        Catch ex As Exception
            ' Exceptions raised inside Contar_Registro, Actualiza or Nuevo arrive already wrapped,
            ' and are wrapped once more here with the same message.
            Throw New Exception(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Seeds id 2 as MODIFICACION, using the same count-then-update-or-insert sequence as
    ''' Auditoria_Estados_1.
    ''' </summary>
    Public Shared Function Auditoria_Estados_2() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 2
            BE.Estado = "MODIFICACION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 3 as IMPRESION; True means the single insert or update touched exactly one row.
    ''' </summary>
    Public Shared Function Auditoria_Estados_3() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 3
            BE.Estado = "IMPRESION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 4 as ELIMINACION; an existing row with a different label is overwritten by
    ''' Actualiza.
    ''' </summary>
    Public Shared Function Auditoria_Estados_4() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 4
            BE.Estado = "ELIMINACION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 5 as ANULACION through Contar_Registro, followed by Actualiza or Nuevo.
    ''' </summary>
    Public Shared Function Auditoria_Estados_5() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 5
            BE.Estado = "ANULACION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 6 as AUTOMATICO; a False result means the chosen write affected either no row or
    ''' several.
    ''' </summary>
    Public Shared Function Auditoria_Estados_6() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 6
            BE.Estado = "AUTOMATICO"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 7 as APROBACION with the shared upsert sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_7() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 7
            BE.Estado = "APROBACION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 8 as ENVIAR; database errors surface as a plain Exception that carries only the
    ''' message.
    ''' </summary>
    Public Shared Function Auditoria_Estados_8() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 8
            BE.Estado = "ENVIAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 9 as RECHAZADO, inserting only when no row with id 9 is counted.
    ''' </summary>
    Public Shared Function Auditoria_Estados_9() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 9
            BE.Estado = "RECHAZADO"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 10 with the label text exactly as written below, which Actualiza copies over any
    ''' stored value.
    ''' </summary>
    Public Shared Function Auditoria_Estados_10() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 10
            BE.Estado = "PROGRMACION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 11 as EXTORNACION using the same sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_11() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 11
            BE.Estado = "EXTORNACION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 12 as RE-ENVIAR; the hyphen is stored as part of the label.
    ''' </summary>
    Public Shared Function Auditoria_Estados_12() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 12
            BE.Estado = "RE-ENVIAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 13 as RECEPCIONA through the count, update or insert path.
    ''' </summary>
    Public Shared Function Auditoria_Estados_13() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 13
            BE.Estado = "RECEPCIONA"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 14 as ATIENDE; each call queries the table again rather than reusing an earlier
    ''' count.
    ''' </summary>
    Public Shared Function Auditoria_Estados_14() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 14
            BE.Estado = "ATIENDE"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 15 as RE-PROGRAMACION, a row separate from id 10.
    ''' </summary>
    Public Shared Function Auditoria_Estados_15() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 15
            BE.Estado = "RE-PROGRAMACION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 16 as GENERAR with the shared upsert sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_16() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 16
            BE.Estado = "GENERAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    Public Shared Function Auditoria_Estados_17() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 17
            BE.Estado = "CANCELACION"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 18 as TRANSFERENCIA using the same count-then-write sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_18() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 18
            BE.Estado = "TRANSFERENCIA"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 19 as FIRMAR via Contar_Registro, followed by Actualiza or Nuevo.
    ''' </summary>
    Public Shared Function Auditoria_Estados_19() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 19
            BE.Estado = "FIRMAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 20 as ENTREGAR, returning True only for exactly one affected row.
    ''' </summary>
    Public Shared Function Auditoria_Estados_20() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 20
            BE.Estado = "ENTREGAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 21 as COBRAR using the same sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_21() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 21
            BE.Estado = "COBRAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 22 as CONTABILIZAR; an existing row keeps its id and only its label changes.
    ''' </summary>
    Public Shared Function Auditoria_Estados_22() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 22
            BE.Estado = "CONTABILIZAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 23 as PREDETERMINAR with the shared upsert sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_23() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 23
            BE.Estado = "PREDETERMINAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 24 as CAMBIAR through the count-then-write path.
    ''' </summary>
    Public Shared Function Auditoria_Estados_24() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 24
            BE.Estado = "CAMBIAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 25 as ABRIR using the same sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_25() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 25
            BE.Estado = "ABRIR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 26 as CERRAR with the shared upsert sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_26() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 26
            BE.Estado = "CERRAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 27 as REGISTRAR using the same sequence.
    ''' </summary>
    Public Shared Function Auditoria_Estados_27() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 27
            BE.Estado = "REGISTRAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Seeds id 28 as RE-ACTIVAR, the highest id this class writes; the ids set across these
    ''' methods run from 1 to 28.
    ''' </summary>
    Public Shared Function Auditoria_Estados_28() As Boolean
        Dim regexito As Boolean
        Try
            Dim BE As New Auditoria_Estado_BE
            BE.IdEstado = 28
            BE.Estado = "RE-ACTIVAR"
            If Contar_Registro(BE.IdEstado) > 0 Then
                regexito = Actualiza(BE)
            Else
                regexito = Nuevo(BE)
            End If
            Return regexito
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
