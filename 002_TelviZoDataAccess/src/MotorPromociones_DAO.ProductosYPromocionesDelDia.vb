' Reads and updates promotion-engine data in SQL Server through an Enterprise Library SqlDatabase
' built from General.Conexion. The three product readers take an engine ID and return a DataTable:
' allowed products from PROMOCION_MOTOR_PRODUCTOS, allowed products from its _2 counterpart, or
' blacklisted products. ActualizarEstados sets the header state of every engine listed in a
' DataTable to '05' inside a single transaction. TraerPromocionesDelDiaPorSucursal sends one
' batch. The batch first collects the engines active today for a company and branch into a table
' variable, then runs thirteen SELECTs scoped to it, and hands the DataSet to
' MapToMotorPromociones_BE. Each method builds its own database object and command, so no state is
' shared between calls.
Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql
Imports TelviZo.BusinessEntities

Partial Public Class MotorPromociones_DAO

    ''' <summary>
    ''' Returns the non-blacklisted products of one engine, with catalog name, discount, offer price
    ''' and collection. An engine with no products yields an empty table that still has its columns.
    ''' </summary>
    Public Function TraerProductos(IdMotor As Int32) As DataTable
        Dim dt As New DataTable

        ' The LEFT JOIN keeps engine products that are missing from PRODUCTOS; their PRODUCTO and
        ' COLECCION come back as DBNull. A null blacklist flag counts as '0', so those rows are
        ' treated as allowed and returned.
        Dim sql As String = "SELECT PMP.IDMOTOR" & vbCrLf &
                ", PMP.CODIGO_PRODUCTO " & vbCrLf &
                ", P.PRODUCTO, ISNULL(FLAG_LISTA_NEGRA,'0')  as FLAG_LISTA_NEGRA, DESCUENTO,PRECIO_OFERTA, P.COLECCION " & vbCrLf &
                " FROM PROMOCION_MOTOR_PRODUCTOS PMP WITH (NOLOCK) " & vbCrLf &
                " LEFT JOIN PRODUCTOS P  WITH (NOLOCK) ON PMP.CODIGO_PRODUCTO = P.CODIGO_PRODUCTO" & vbCrLf &
                " WHERE PMP.IDMOTOR = @1 and ISNULL(FLAG_LISTA_NEGRA,'0')='0'  "
        ' The engine ID is bound as a typed Int32 parameter rather than concatenated into the SQL
        ' text.
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            ' CommandTimeout is in seconds, so this value lets the query run far longer than the
            ' 30-second default before it is cancelled.
            cmd.CommandTimeout = 100000000

            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IdMotor

            ' The statement produces a single result set, so Tables(0) is always the product list.
            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            ' Callers receive a plain Exception with only the message text; the original exception
            ' type and stack trace are not carried along.
            Throw New Exception(ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Same filter and parameter handling as TraerProductos, but reads PROMOCION_MOTOR_PRODUCTOS_2
    ''' and returns no COLECCION column. Code reading this table by column name must not expect
    ''' COLECCION.
    ''' </summary>
    Public Function TraerProductos2(IdMotor As Int32) As DataTable
        Dim dt As New DataTable

        Dim sql As String = "SELECT PMP.IDMOTOR" & vbCrLf &
                ", PMP.CODIGO_PRODUCTO " & vbCrLf &
                ", P.PRODUCTO, ISNULL(FLAG_LISTA_NEGRA,'0')  as FLAG_LISTA_NEGRA, DESCUENTO,PRECIO_OFERTA " & vbCrLf &
                " FROM  PROMOCION_MOTOR_PRODUCTOS_2  PMP WITH (NOLOCK) " & vbCrLf &
                " LEFT JOIN PRODUCTOS P  WITH (NOLOCK) ON PMP.CODIGO_PRODUCTO = P.CODIGO_PRODUCTO" & vbCrLf &
                " WHERE PMP.IDMOTOR = @1 and ISNULL(FLAG_LISTA_NEGRA,'0')='0'  "
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IdMotor

            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' The complement of TraerProductos: it returns only rows whose flag is exactly '1' and omits
    ''' the discount and price columns. A null flag is read as '0', so such products never appear
    ''' here.
    ''' </summary>
    Public Function TraerProductosListaNegra(IdMotor As Int32) As DataTable
        Dim dt As New DataTable

        Dim sql As String = "SELECT PMP.IDMOTOR" & vbCrLf &
                ", PMP.CODIGO_PRODUCTO " & vbCrLf &
                ", P.PRODUCTO , ISNULL(FLAG_LISTA_NEGRA,'0') as FLAG_LISTA_NEGRA   " & vbCrLf &
                " FROM PROMOCION_MOTOR_PRODUCTOS PMP WITH (NOLOCK) " & vbCrLf &
                " LEFT JOIN PRODUCTOS P  WITH (NOLOCK) ON PMP.CODIGO_PRODUCTO = P.CODIGO_PRODUCTO" & vbCrLf &
                " WHERE PMP.IDMOTOR = @1 and ISNULL(FLAG_LISTA_NEGRA,'0')='1' "
        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = IdMotor

            dt = db.ExecuteDataSet(cmd).Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return dt
    End Function


    ''' <summary>
    ''' Marks each engine in dtPromo with state '05' as one unit of work. It returns True only when
    ''' the table has rows and every update touched at least one header row.
    ''' </summary>
    Public Function ActualizarEstados(dtPromo As DataTable) As Boolean
        Dim db As New SqlDatabase(General.Conexion)

        Dim blnResultado As Boolean = True
        Dim Insert As String

        Dim cnx As DbConnection
        Dim Tx As DbTransaction
        Dim Cmd As System.Data.Common.DbCommand
        Dim Rows As Int32
        Dim idmotor As Int32

        Try
            ' Using disposes the connection on every exit, including the early Return False and
            ' any exception.
            cnx = db.CreateConnection
            Using cnx
                cnx.Open()
                ' Every update runs on this transaction, so a failure on a later row also undoes
                ' the updates already made for earlier rows.
                Tx = cnx.BeginTransaction
                Try


                    For Each dtRow As DataRow In dtPromo.Rows

                        ' Each row must hold an idmotor value convertible to Int32; a DBNull or
                        ' non-numeric value throws and the transaction is rolled back in the catch
                        ' below.
                        idmotor = dtRow("idmotor")

                        Insert = " update PROMOCION_MOTOR_CABECERA set codigo_estado = '05' WHERE IDMOTOR = @1;"

                        Cmd = db.GetSqlStringCommand(Insert)
                        Cmd.CommandTimeout = 100000000

                        Cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
                        Cmd.Parameters("@1").Value = idmotor

                        ' Passing Tx makes the library run the command on the transaction's open
                        ' connection instead of opening a new one.
                        Rows = db.ExecuteNonQuery(Cmd, Tx)

                        ' An ID with no matching header row aborts the whole batch. For example,
                        ' with rows for engines 5 and 9 where 9 does not exist, engine 5's update
                        ' is rolled back and the method returns False.
                        If Rows <= 0 Then
                            Tx.Rollback()
                            Return False
                        End If

                    Next

                    ' The commit is reached only after every row has updated at least one header
                    ' row.
                    Tx.Commit()
                    ' For an empty dtPromo the loop never runs, so an empty transaction is
                    ' committed and False is returned.
                    Return dtPromo.Rows.Count > 0

                Catch ex As Exception
                    ' The rollback runs before the rethrow so that a partial set of state changes
                    ' is not left pending. The outer catch then wraps the message a second time.
                    Tx.Rollback()
                    Throw New Exception(ex.Message)
                End Try
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function TraerPromocionesDelDiaPorSucursal(idEmpresa As Int32, idSucursal As Int32) As List(Of MotorPromociones_BE)
        Dim lista As New List(Of MotorPromociones_BE)

        ' An engine counts as active when its header state is '01', it is linked to the requested
        ' company and branch, and today falls inside its date window. A null FECHA_INICIO or
        ' FECHA_FIN leaves that side of the window open. For example, a null start with an end
        ' date of yesterday is excluded. Only the 'Descuento' branch also needs a minimum discount
        ' percentage or an offer price above zero. EXISTS keeps a single row per header even when
        ' several branch rows match. This matters because the PRIMARY KEY on IDMOTOR makes the
        ' INSERT, and with it the whole batch, fail on a repeated engine.
        Dim sqlPromocionActiva As String =
            "DECLARE @PromocionMotorActiva TABLE (IDMOTOR INT NOT NULL PRIMARY KEY) " & vbCrLf &
            "INSERT @PromocionMotorActiva " & vbCrLf &
            "SELECT PMC.IDMOTOR " & vbCrLf &
            "FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION " & vbCrLf &
            "WHERE PMC.CODIGO_ESTADO = '01' " & vbCrLf &
            "AND EXISTS(SELECT 1 FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) WHERE PMS.IDMOTOR = PMC.IDMOTOR AND PMS.IDEMPRESA = @1 AND PMS.IDSUCURSAL = @2) " & vbCrLf &
            "AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN) AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO) " & vbCrLf &
            "AND (ISNULL(TP.PORC_DESCUENTO_MINIMO, 0) > 0 OR ISNULL(TP.PRECIO_OFERTA, 0) > 0) AND TP.TIPO_PROMOCION = 'Descuento' " & vbCrLf &
            "union all " & vbCrLf &
            "SELECT PMC.IDMOTOR FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION " & vbCrLf &
            "WHERE PMC.CODIGO_ESTADO = '01' AND EXISTS(SELECT 1 FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) " & vbCrLf &
            "WHERE PMS.IDMOTOR = PMC.IDMOTOR AND PMS.IDEMPRESA = @1  AND PMS.IDSUCURSAL = @2) AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN) " & vbCrLf &
            "AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO) " & vbCrLf &
            "AND TP.TIPO_PROMOCION = 'Descuento Diferencial' " & vbCrLf &
            "union all " & vbCrLf &
            "SELECT PMC.IDMOTOR FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION " & vbCrLf &
            "WHERE PMC.CODIGO_ESTADO = '01' AND EXISTS(SELECT 1 FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) " & vbCrLf &
            "WHERE PMS.IDMOTOR = PMC.IDMOTOR AND PMS.IDEMPRESA = @1  AND PMS.IDSUCURSAL = @2) AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN) " & vbCrLf &
            "AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO) " & vbCrLf &
            "AND TP.TIPO_PROMOCION = 'Descuento Sobre Descuento' " & vbCrLf &
            "union all " & vbCrLf &
            "SELECT PMC.IDMOTOR FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION " & vbCrLf &
            "WHERE PMC.CODIGO_ESTADO = '01' AND EXISTS(SELECT 1 FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) " & vbCrLf &
            "WHERE PMS.IDMOTOR = PMC.IDMOTOR AND PMS.IDEMPRESA = @1  AND PMS.IDSUCURSAL = @2) AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN) " & vbCrLf &
            "AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO) " & vbCrLf &
            "AND TP.TIPO_PROMOCION = 'Descuento Global' " & vbCrLf &
            "union all " & vbCrLf &
            "SELECT PMC.IDMOTOR FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION " & vbCrLf &
            "WHERE PMC.CODIGO_ESTADO = '01' AND EXISTS(SELECT 1 FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) " & vbCrLf &
            "WHERE PMS.IDMOTOR = PMC.IDMOTOR AND PMS.IDEMPRESA = @1  AND PMS.IDSUCURSAL = @2) AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN) " & vbCrLf &
            "AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO) " & vbCrLf &
            "AND TP.TIPO_PROMOCION = 'Compre M pague N' " & vbCrLf &
            "union all " & vbCrLf &
            "SELECT PMC.IDMOTOR FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION " & vbCrLf &
            "WHERE PMC.CODIGO_ESTADO = '01' AND EXISTS(SELECT 1 FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK) " & vbCrLf &
            "WHERE PMS.IDMOTOR = PMC.IDMOTOR AND PMS.IDEMPRESA = @1  AND PMS.IDSUCURSAL = @2) AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN) " & vbCrLf &
            "AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO) " & vbCrLf &
            "AND TP.TIPO_PROMOCION = 'Descuento Combos' " & vbCrLf &
           "union all " & vbCrLf &
            "SELECT PMC.IDMOTOR FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK)  " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION  " & vbCrLf &
            "WHERE PMC.CODIGO_ESTADO = '01' AND EXISTS(SELECT 1 FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK)  " & vbCrLf &
            "WHERE PMS.IDMOTOR = PMC.IDMOTOR AND PMS.IDEMPRESA = @1  AND PMS.IDSUCURSAL = @2) AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN)  " & vbCrLf &
            "AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO)  " & vbCrLf &
            "AND TP.TIPO_PROMOCION = 'Descuento Manual' " & vbCrLf &
            "union all " & vbCrLf &
            "SELECT PMC.IDMOTOR FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK)  " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION  " & vbCrLf &
            "WHERE PMC.CODIGO_ESTADO = '01' AND EXISTS(SELECT 1 FROM PROMOCION_MOTOR_SUCURSALES PMS (NOLOCK)  " & vbCrLf &
            "WHERE PMS.IDMOTOR = PMC.IDMOTOR AND PMS.IDEMPRESA = @1  AND PMS.IDSUCURSAL = @2) AND (PMC.FECHA_FIN IS NULL OR GETDATE() <= PMC.FECHA_FIN)  " & vbCrLf &
            "AND (PMC.FECHA_INICIO IS NULL OR GETDATE() >= PMC.FECHA_INICIO)  " & vbCrLf &
            "AND TP.TIPO_PROMOCION = 'Descuento 2do Producto' "

        ' The first result set holds one row per active engine with its promotion type settings.
        ' ISNULL turns missing numeric settings into 0, and CANTIDAD_TICKET is always returned as
        ' the constant 0.
        Dim sqlPromocionesActivas As String =
            " SELECT PMC.IDMOTOR, TP.IDTIPO_PROMOCION, TP.TIPO_PROMOCION, PMC.DESCRIPCION AS GLOSA, ISNULL(TP.PORC_DESCUENTO_MINIMO, 0) AS PORC_DESCUENTO_MINIMO, ISNULL(TP.PRECIO_OFERTA, 0) AS PRECIO_OFERTA, ISNULL(TP.CANTIDAD_MINIMA_UNIDADES, 0) AS CANTIDAD_MINIMA_UNIDADES, ISNULL(TP.ONOMASTICO_CANTIDAD_ITEMS_MAXIMO, 0) AS ONOMASTICO_CANTIDAD_ITEMS_MAXIMO, ISNULL(TP.CANTIDAD_TICKET_MAXIMO, 0) AS CANTIDAD_TICKET_MAXIMO, 0 AS CANTIDAD_TICKET,ISNULL(TP.CANTIDAD_COMPRA, 0) AS CANTIDAD_COMPRA, ISNULL(TP.CANTIDAD_PAGO, 0) AS CANTIDAD_PAGO " & vbCrLf &
            "FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbCrLf &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION " & vbCrLf &
            "JOIN @PromocionMotorActiva X ON PMC.IDMOTOR = X.IDMOTOR "

        ' The older flags are returned as stored and may be DBNull. The newer flags default to 'N'
        ' and CODIGO_VALE_GENERICO defaults to an empty string.
        Dim sqlParametros As String =
            " SELECT IDMOTOR, IDMOTOR_PARAMETRO, FLAG_CATEGORIAS, FLAG_ACUMULA_PUNTOS, FLAG_LISTA_PRODUCTOS, FLAG_MARCA, FLAG_TEMPORADAS, FLAG_TIPOCOMPRA, FLAG_LISTA_NEGRA, FLAG_CONVENIOS,FLAG_TIPO_COMPRA, FLAG_GLOBAL, FLAG_DNI, isnull(FLAG_LISTA_PRECIO_OFERTA,'N') as FLAG_LISTA_PRECIO_OFERTA, isnull(FLAG_COMBO,'N') as FLAG_COMBO , isnull(FLAG_MANUAL,'N') as FLAG_MANUAL , isnull(FLAG_2DO_PRODUCTO,'N') as FLAG_2DO_PRODUCTO, isnull(FLAG_LISTA_PRODUCTOS2,'N') as FLAG_LISTA_PRODUCTOS2, isnull(FLAG_CATEGORIAS2,'N') as FLAG_CATEGORIAS2, isnull(FLAG_GRATIS,'N') as FLAG_GRATIS, isnull(FLAG_VALE_AUTO,'N') as FLAG_VALE_AUTO, isnull(FLAG_VALE_GENERICO,'N') as FLAG_VALE_GENERICO, isnull(CODIGO_VALE_GENERICO,'') as CODIGO_VALE_GENERICO  " & vbCrLf &
            "FROM PROMOCION_MOTOR_PARAMETROS (NOLOCK) " & vbCrLf &
            "WHERE IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        ' Resolves each characteristic item of an engine parameter to its characteristic's
        ' IDENTIFICADOR through two inner joins. Items without a matching characteristic are
        ' dropped.
        Dim sqlParametrosCaracteristicas As String =
            " SELECT A.IDMOTOR, A.IDMOTOR_PARAMETRO, A.IDITEM, C.IDENTIFICADOR " & vbCrLf &
            "FROM PROMOCION_MOTOR_PARAMETROS_CARACTERISTICAS A (NOLOCK) " & vbCrLf &
            "JOIN CARACTERISTICAS_ITEMS B (NOLOCK) ON A.IDITEM = B.IDITEM " & vbCrLf &
            "JOIN CARACTERISTICAS C (NOLOCK) ON B.IDCARACTERISTICA = c.IDCARACTERISTICA " & vbCrLf &
            "WHERE A.IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        ' These per-engine detail sets (category lines, brands, products, agreements and identity
        ' numbers) read their table directly, limited to the active engines.
        Dim sqlCategoriasLineas As String =
            " SELECT IDMOTOR, SECUENCIA, IDCATEGORIA, IDLINEA, DESCUENTO  " & vbCrLf &
            "FROM PROMOCION_MOTOR_CATEGORIAS_LINEAS (NOLOCK) " & vbCrLf &
            "WHERE IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        Dim sqlMarcas As String =
            " SELECT IDMOTOR, CODIGO_MARCA " & vbCrLf &
            "FROM PROMOCION_MOTOR_MARCAS (NOLOCK) " & vbCrLf &
            "WHERE IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        ' Unlike TraerProductos, this set keeps blacklisted rows and does not apply ISNULL to
        ' FLAG_LISTA_NEGRA.
        Dim sqlProductos As String =
            " SELECT IDMOTOR, CODIGO_PRODUCTO, FLAG_LISTA_NEGRA, DESCUENTO, PRECIO_OFERTA " & vbCrLf &
            "FROM PROMOCION_MOTOR_PRODUCTOS (NOLOCK) " & vbCrLf &
            "WHERE IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        Dim sqlConvenios As String =
            " SELECT IDMOTOR, SECUENCIA, RUC, NOMBRE, DESCUENTO,TOPEMAXIMO  " & vbCrLf &
            "FROM PROMOCION_MOTOR_CONVENIO (NOLOCK) " & vbCrLf &
            "WHERE IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        Dim sqlDnis As String =
            " SELECT IDMOTOR, SECUENCIA, NUMERO_IDENTIDAD, IDPERSONA, DESCUENTO  " & vbCrLf &
            "FROM PROMOCION_MOTOR_DNI (NOLOCK) " & vbCrLf &
            "WHERE IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        ' Same columns as the active-promotions set except CANTIDAD_COMPRA and CANTIDAD_PAGO, so
        ' it is returned as a separate result set with its own shape.
        Dim sqlTipoCompras As String =
            " SELECT PMC.IDMOTOR, TP.IDTIPO_PROMOCION, TP.TIPO_PROMOCION, PMC.DESCRIPCION AS GLOSA, ISNULL(TP.PORC_DESCUENTO_MINIMO, 0) AS PORC_DESCUENTO_MINIMO, ISNULL(TP.PRECIO_OFERTA, 0) AS PRECIO_OFERTA, ISNULL(TP.CANTIDAD_MINIMA_UNIDADES, 0) AS CANTIDAD_MINIMA_UNIDADES, ISNULL(TP.ONOMASTICO_CANTIDAD_ITEMS_MAXIMO, 0) AS ONOMASTICO_CANTIDAD_ITEMS_MAXIMO, ISNULL(TP.CANTIDAD_TICKET_MAXIMO, 0) AS CANTIDAD_TICKET_MAXIMO, 0 AS CANTIDAD_TICKET " & vbCrLf &
            "FROM PROMOCION_MOTOR_CABECERA PMC (NOLOCK) " & vbCrLF &
            "JOIN PROMOCION_MOTOR_TIPO_PROMOCION TP (NOLOCK) ON PMC.IDTIPO_PROMOCION = TP.IDTIPO_PROMOCION " & vbCrLf &
            "JOIN @PromocionMotorActiva X ON PMC.IDMOTOR = X.IDMOTOR "

        ' Unpivots the four product columns of each combo row into one row per filled slot.
        ' PRODUCTO records the slot number, and CANTIDAD_PRODUCTOS is taken from the promotion
        ' type's CANTIDAD_COMPRA. For example, a combo holding codes A, B, an empty string and
        ' NULL yields two rows, with slots 1 and 2. ORDER BY 1,2,3 sorts by engine, sequence and
        ' slot.
        Dim sqlCombos As String =
          "SELECT * FROM ( " & vbCrLf &
        " SELECT     a.IDMOTOR, a.SECUENCIA, 1 AS PRODUCTO,c.CANTIDAD_COMPRA as CANTIDAD_PRODUCTOS , a.CODIGO_PRODUCTO1 AS CODIGO_PRODUCTO, a.PRECIO_OFERTA" & vbCrLf &
        " FROM         PROMOCION_MOTOR_COMBO a (NOLOCK) " & vbCrLf &
        " inner join PROMOCION_MOTOR_CABECERA b (NOLOCK)on a.IDMOTOR=b.IDMOTOR " & vbCrLf &
        " inner join PROMOCION_MOTOR_TIPO_PROMOCION c (NOLOCK)on b.IDTIPO_PROMOCION=c.IDTIPO_PROMOCION " & vbCrLf &
        " WHERE     (a.CODIGO_PRODUCTO1 <> '' AND a.CODIGO_PRODUCTO1 IS NOT NULL) " & vbCrLf &
        " UNION ALL  " & vbCrLf &
        " SELECT     a.IDMOTOR, a.SECUENCIA, 2 AS PRODUCTO,c.CANTIDAD_COMPRA as CANTIDAD_PRODUCTOS , a.CODIGO_PRODUCTO2 AS CODIGO_PRODUCTO, a.PRECIO_OFERTA " & vbCrLf &
        " FROM         PROMOCION_MOTOR_COMBO a (NOLOCK) " & vbCrLf &
        " inner join PROMOCION_MOTOR_CABECERA b (NOLOCK)on a.IDMOTOR=b.IDMOTOR " & vbCrLf &
        " inner join PROMOCION_MOTOR_TIPO_PROMOCION c (NOLOCK)on b.IDTIPO_PROMOCION=c.IDTIPO_PROMOCION " & vbCrLf &
        " WHERE     (a.CODIGO_PRODUCTO2 <> '' AND a.CODIGO_PRODUCTO2 IS NOT NULL) " & vbCrLf &
        " UNION ALL  " & vbCrLf &
        " SELECT     a.IDMOTOR, a.SECUENCIA, 3 AS PRODUCTO,c.CANTIDAD_COMPRA as CANTIDAD_PRODUCTOS , a.CODIGO_PRODUCTO3 AS CODIGO_PRODUCTO, a.PRECIO_OFERTA " & vbCrLf &
        " FROM         PROMOCION_MOTOR_COMBO a (NOLOCK) " & vbCrLf &
        " inner join PROMOCION_MOTOR_CABECERA b (NOLOCK)on a.IDMOTOR=b.IDMOTOR " & vbCrLf &
        " inner join PROMOCION_MOTOR_TIPO_PROMOCION c (NOLOCK)on b.IDTIPO_PROMOCION=c.IDTIPO_PROMOCION " & vbCrLf &
        " WHERE     (a.CODIGO_PRODUCTO3 <> '' AND a.CODIGO_PRODUCTO3 IS NOT NULL) " & vbCrLf &
        " UNION ALL  " & vbCrLf &
        " SELECT     a.IDMOTOR, a.SECUENCIA, 4 AS PRODUCTO,c.CANTIDAD_COMPRA as CANTIDAD_PRODUCTOS , a.CODIGO_PRODUCTO4 AS CODIGO_PRODUCTO, a.PRECIO_OFERTA " & vbCrLf &
        " FROM         PROMOCION_MOTOR_COMBO a (NOLOCK) " & vbCrLf &
        " inner join PROMOCION_MOTOR_CABECERA b (NOLOCK)on a.IDMOTOR=b.IDMOTOR " & vbCrLf &
        " inner join PROMOCION_MOTOR_TIPO_PROMOCION c (NOLOCK)on b.IDTIPO_PROMOCION=c.IDTIPO_PROMOCION " & vbCrLf &
        " WHERE     (a.CODIGO_PRODUCTO4 <> '' AND a.CODIGO_PRODUCTO4 IS NOT NULL)) AX " & vbCrLf &
        " WHERE AX.IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva)  AND AX.CODIGO_PRODUCTO IS NOT NULL ORDER BY 1,2,3"

        ' Lists the active 'Descuento Manual' engines with their branch rows. It filters by branch
        ' @2 only, not by company, and returns one row per matching PROMOCION_MOTOR_SUCURSALES
        ' row.
        Dim sqlListarRanking As String =
            "  SELECT B.IDMOTOR, B.DESCRIPCION,IDEMPRESA, IDSUCURSAL FROM PROMOCION_MOTOR_TIPO_PROMOCION A " & vbCrLf &
            "INNER JOIN PROMOCION_MOTOR_CABECERA B  (NOLOCK) ON A.IDTIPO_PROMOCION=B.IDTIPO_PROMOCION " & vbCrLf &
            "INNER JOIN PROMOCION_MOTOR_SUCURSALES C  (NOLOCK) ON B.IDMOTOR=C.IDMOTOR " & vbCrLf &
            "WHERE TIPO_PROMOCION='Descuento Manual' AND B.CODIGO_ESTADO='01' " & vbCrLf &
            "AND B.IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva)  AND IDSUCURSAL = @2 "

        ' Reads the _2 category-line and product tables for the same active engines. In the
        ' category-line set, ISNULL turns missing discount and offer price values into 0.
        Dim sqlCategoriaLinea2 As String =
            " SELECT IDMOTOR, SECUENCIA, IDCATEGORIA, IDLINEA, ISNULL(DESCUENTO,0) AS DESCUENTO, ISNULL(PRECIO_OFERTA,0) AS PRECIO_OFERTA  " & vbCrLf &
            "FROM PROMOCION_MOTOR_CATEGORIAS_LINEAS_2 (NOLOCK) " & vbCrLf &
            "WHERE IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        Dim sqlProductos2 As String =
            " SELECT IDMOTOR, CODIGO_PRODUCTO, FLAG_LISTA_NEGRA, DESCUENTO, PRECIO_OFERTA " & vbCrLf &
            "FROM PROMOCION_MOTOR_PRODUCTOS_2 (NOLOCK) " & vbCrLf &
            "WHERE IDMOTOR IN (SELECT IDMOTOR FROM @PromocionMotorActiva) "

        ' The table variable exists only within this batch, so every statement has to be sent in
        ' one command. Result sets come back in this concatenation order, which sets the table
        ' index each one has in the DataSet; reordering these pieces changes which table the
        ' mapper reads.
        Dim sql As String = sqlPromocionActiva & vbNewLine & sqlPromocionesActivas & vbNewLine & sqlParametros & vbNewLine & sqlParametrosCaracteristicas & vbNewLine & sqlCategoriasLineas & vbNewLine & sqlMarcas & vbNewLine & sqlProductos & vbNewLine & sqlConvenios & vbNewLine & sqlDnis & vbNewLine & sqlTipoCompras & vbNewLine & sqlCombos & vbNewLine & sqlListarRanking & vbNewLine & sqlCategoriaLinea2 & vbNewLine & sqlProductos2

        Dim db As New SqlDatabase(General.Conexion)
        Dim cmd As DbCommand = db.GetSqlStringCommand(sql)

        Try
            cmd.CommandTimeout = 100000000

            ' @1 and @2 are declared once and shared by every statement in the batch that
            ' references them.
            cmd.Parameters.Add(New SqlClient.SqlParameter("@1", SqlDbType.Int))
            cmd.Parameters("@1").Value = idEmpresa

            cmd.Parameters.Add(New SqlClient.SqlParameter("@2", SqlDbType.Int))
            cmd.Parameters("@2").Value = idSucursal

            ' The INSERT into the table variable produces no result set, so the DataSet holds only
            ' the thirteen SELECT results.
            Dim ds As DataSet = db.ExecuteDataSet(cmd)

            ' The "ACTIVAS" argument is passed to the mapper together with the full DataSet.
            lista = MapToMotorPromociones_BE(ds, "ACTIVAS")

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return lista
    End Function

End Class
