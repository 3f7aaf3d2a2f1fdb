' Reads the details of one collection (cobranza) for one company: the sales and promissory notes
' it affects, either all of them or only those tied to a receipt application, plus its retentions,
' cheques, credit notes, card entries and DEFINIDOS rows. The four affected-document queries group
' the affected rows by document and installment, and also by application where one is joined. They
' add lookup columns through correlated subqueries and return a SqlDataReader opened with
' CommandBehavior.CloseConnection, so the caller owns both the reader and its connection. The Ds
' methods instead fill a new DataSet, close the connection and return disconnected data. The cnn,
' sql, cmd, dr, da and ds variables are not local, so each call overwrites the ones it uses.
Imports BD.ABD
Imports System.Data.SqlClient
Imports System.Data
Partial Public Class Cobranzas

    ''' <summary>
    ''' Returns one row for each sale and installment that the given collection affects in
    ''' FACTURAAFECTADA. Grouping by CODCOBRANZA, CODVENTA and CODNUMEROCUOTA makes every MAX(...)
    ''' just the group's own value, while SUM(FA.IMPORTE) totals the amount: two rows for sale 15,
    ''' installment 1, with 100 and 50 give one row with IMPORTEDEBITO 150. If nothing matches, the
    ''' reader has no rows at all, because a grouped aggregate over no input yields no groups; the
    ''' ISNULL defaults only cover null columns inside a group.
    ''' </summary>
    Public Function Cobranzas_FacturaAfectada(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader

        cnn = New SqlConnection
        ' ExecuteReader needs an open connection and this method never calls Open, so the
        ' connection returned by ser.Abrir has to be open already.
        cnn = ser.Abrir
        sql = " "
        ' The parameters are copied into fixed NUMERIC locals, so a company code over nine digits
        ' or a collection code over eighteen overflows these SET statements and the command fails.
        ' Each lookup is correlated on MAX(FA.CODVENTA) or MAX(FA.CODCOBRANZA), which inside a
        ' group is the grouping value itself. Each result is trimmed, cast to VARCHAR(40) and
        ' replaced by an empty string when nothing is found, so exchange rates and currency codes
        ' come back as text. CODAPLICACION is cast to NUMERIC(9) instead and defaults to 0. The
        ' COBRANZAS and APLICACIONRECIBO subqueries group by the single collection code, so they
        ' give at most one row.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & _
        "SET @EMPRE = @PEMPRE SET @CODCOBRANZA = @PCODCOBRANZA" & _
        "  SELECT " & _
        "ISNULL(MAX(FA.CODAFECTADA),0) AS CODAFECTADA, " & _
        "ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA,ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, " & _
        "ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO,ISNULL(MAX(FA.CODNUMEROCUOTA),0) AS CODNUMEROCUOTA, " & _
        "ISNULL(MAX(FA.CODVENTA),0) AS CODVENTA,ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEDEBITO," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, VENTAS V " & _
        "WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
        "AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, " & _
        "VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESCOMPROBANTE,isnull(rtrim(cast((SELECT V.NUMVENTA " & _
        " FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & _
        "isnull(rtrim(cast((SELECT V.COTIZACION1  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') " & _
        "AS COTIZACION1DEBITO, isnull(rtrim(cast((SELECT V.COTIZACION2  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') " & _
        "AS COTIZACION2DEBITO,isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') " & _
        "AS CODMONEDADEBITO,isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, VENTAS V " & _
        "WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
         "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA " & _
        "GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & _
        "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA GROUP BY CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION " & _
        "FROM FACTURAAFECTADA FA WHERE FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE GROUP BY CODCOBRANZA,  CODVENTA, " & _
        "CODNUMEROCUOTA"

        cmd = New SqlCommand(sql, cnn)
        ' AddWithValue infers bigint from the Long arguments, and the SET statements above convert
        ' them to the NUMERIC locals.
        cmd.Parameters.AddWithValue("@PEMPRE", CodEmpresa)
        cmd.Parameters.AddWithValue("@PCODCOBRANZA", CodCobranza)
        ' The reader is returned while cnn is still open, since it reads from that connection.
        ' Closing the reader closes it.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr

    End Function
    ''' <summary>
    ''' Lists the affected sale lines of a collection that have a receipt application with
    ''' TIPOAFECTADO = 0, one row for each application, sale and installment. The inner join drops
    ''' any FACTURAAFECTADA row without a matching APLICACIONRECIBO row, and a row linked to two
    ''' applications appears once under each. CODAPLICADA is the group's own application.
    ''' CODAPLICACION comes from a subquery whose AP alias ranges over the whole collection, so it
    ''' is the collection's highest application code, not the row's.
    ''' </summary>
    Public Function ReciboAplicado_Facturas(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader

        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = " "
        ' Besides CODAPLICADA, this select returns the sale's currency twice. One copy comes under
        ' the name CODMONEDA, after the affected row's own CODMONEDA, so the reader has two
        ' columns with that name and only their positions tell them apart.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & _
        "SET @EMPRE = @PEMPRE SET @CODCOBRANZA = @PCODCOBRANZA" & _
        "  SELECT " & _
        "ISNULL(MAX(FA.CODAFECTADA),0) AS CODAFECTADA, " & _
        "ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA,ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, " & _
        "ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO, " & _
        "ISNULL(MAX(FA.CODNUMEROCUOTA),0) AS CODNUMEROCUOTA, " & _
        "ISNULL(MAX(FA.CODVENTA),0) AS CODVENTA, " & _
        "ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEDEBITO, " & _
        "ISNULL(MAX(AP.CODAPLICACION),0) AS CODAPLICADA," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, VENTAS V " & _
        "WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
        "AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, " & _
        "VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESCOMPROBANTE,isnull(rtrim(cast((SELECT V.NUMVENTA " & _
        " FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & _
        "isnull(rtrim(cast((SELECT V.COTIZACION1  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') " & _
        "AS COTIZACION1DEBITO, isnull(rtrim(cast((SELECT V.COTIZACION2  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') " & _
        "AS COTIZACION2DEBITO, isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS CODMONEDA," & _
        "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS CODMONEDADEBITO," & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, VENTAS V " & _
        "WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA " & _
        "GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & _
        "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA GROUP BY CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION " & _
        "FROM FACTURAAFECTADA FA, APLICACIONRECIBO AP " & _
        "WHERE FA.CODAFECTADA = AP.CODAFECTADA AND AP.TIPOAFECTADO = 0 " & _
        "AND FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE GROUP BY AP.CODAPLICACION, FA.CODVENTA, FA.CODNUMEROCUOTA "

        cmd = New SqlCommand(sql, cnn)
        cmd.Parameters.AddWithValue("@PEMPRE", CodEmpresa)
        cmd.Parameters.AddWithValue("@PCODCOBRANZA", CodCobranza)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr

    End Function
    ''' <summary>
    ''' Counterpart of ReciboAplicado_Facturas for promissory notes: it reads FACTURAAFECTADA2 and
    ''' keeps applications whose TIPOAFECTADO is non-null and not 0, so the two methods split
    ''' applications on that column. Rows are grouped by application, collection, note and
    ''' installment. CODAFECTADA2 and NUMEROCUOTA are aliased as CODAFECTADA and CODNUMEROCUOTA, so
    ''' both results expose those columns under the same names. The amount arrives as IMPORTEPAGARE
    ''' and the document as CODPAGARE and NUMPAGARE.
    ''' </summary>
    Public Function ReciboAplicado_Pagare(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = " "
        ' The lookups follow the sale queries but read PAGARE instead of VENTAS and are correlated
        ' on MAX(FA.CODPAGARE), which equals the group's note. Currency and rate values again come
        ' back as trimmed text.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & _
        "SET @EMPRE = @PEMPRE" & _
        " SET @CODCOBRANZA = @PCODCOBRANZA" & _
        " SELECT " & _
        "ISNULL(MAX(FA.CODAFECTADA2),0) AS CODAFECTADA, " & _
        "ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA,ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, " & _
        "ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO,ISNULL(MAX(FA.NUMEROCUOTA),0) AS CODNUMEROCUOTA, " & _
        "ISNULL(MAX(FA.CODPAGARE),0) AS CODPAGARE,ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEPAGARE, " & _
        "ISNULL(MAX(AP.CODAPLICACION),0) AS CODAPLICADA, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, PAGARE P " & _
        "WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
        "AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, " & _
        "PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODPAGARE)=P.CODPAGARE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & _
        "isnull(rtrim(cast((SELECT P.NUMPAGARE  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMPAGARE, " & _
        "isnull(rtrim(cast((SELECT P.COTIZACION1  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') " & _
        "AS COTIZACION1DEBITO, isnull(rtrim(cast((SELECT P.COTIZACION2  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') " & _
        "AS COTIZACION2DEBITO, isnull(rtrim(cast((SELECT P.CODMONEDA  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') " & _
        "AS CODMONEDADEBITO, isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & _
        "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA GROUP BY CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION " & _
        "FROM FACTURAAFECTADA2 FA, APLICACIONRECIBO AP " & _
        "WHERE FA.CODAFECTADA2 = AP.CODAFECTADA AND AP.TIPOAFECTADO <> 0 " & _
        "AND FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & _
        "GROUP BY  AP.CODAPLICACION, FA.CODCOBRANZA, FA.CODPAGARE, FA.NUMEROCUOTA"

        cmd = New SqlCommand(sql, cnn)
        cmd.Parameters.AddWithValue("@PEMPRE", CodEmpresa)
        cmd.Parameters.AddWithValue("@PCODCOBRANZA", CodCobranza)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr

    End Function
    ''' <summary>
    ''' Returns each promissory-note line that the collection affects in FACTURAAFECTADA2, one row
    ''' for each note and installment, whether or not a receipt application exists for it. A note
    ''' with installments 1 and 2 gives two rows, each with that installment's summed IMPORTE.
    ''' Unlike ReciboAplicado_Pagare there is no CODAPLICADA column; only CODAPLICACION, the
    ''' collection's highest application code or 0, reflects applications.
    ''' </summary>
    Public Function Cobranzas_PagareAfectado(ByVal CodCobranza As Long, ByVal CodEmpresa As Long) As SqlDataReader

        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = " "

        ' The unqualified GROUP BY columns resolve to FA, the only table in the FROM clause.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & _
        "SET @EMPRE = @PEMPRE SET @CODCOBRANZA = @PCODCOBRANZA" & _
        " SELECT " & _
        "ISNULL(MAX(FA.CODAFECTADA2),0) AS CODAFECTADA, " & _
        "ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA,ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, " & _
        "ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO,ISNULL(MAX(FA.NUMEROCUOTA),0) AS CODNUMEROCUOTA, " & _
        "ISNULL(MAX(FA.CODPAGARE),0) AS CODPAGARE,ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEPAGARE," & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, PAGARE P " & _
        "WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
        "AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, " & _
        "PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODPAGARE)=P.CODPAGARE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & _
        "isnull(rtrim(cast((SELECT P.NUMPAGARE  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMPAGARE, " & _
        "isnull(rtrim(cast((SELECT P.COTIZACION1  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') " & _
        "AS COTIZACION1DEBITO, isnull(rtrim(cast((SELECT P.COTIZACION2  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') " & _
        "AS COTIZACION2DEBITO, isnull(rtrim(cast((SELECT P.CODMONEDA  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') " & _
        "AS CODMONEDADEBITO, isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS DESMONEDADEB, " & _
        "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & _
        "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & _
        "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE " & _
        "AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA GROUP BY CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION " & _
        "FROM FACTURAAFECTADA2 FA " & _
        "WHERE FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE GROUP BY CODCOBRANZA,  CODPAGARE, " & _
        "NUMEROCUOTA"

        cmd = New SqlCommand(sql, cnn)
        cmd.Parameters.AddWithValue("@PEMPRE", CodEmpresa)
        cmd.Parameters.AddWithValue("@PCODCOBRANZA", CodCobranza)
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr

    End Function

    ''' <summary>
    ''' Loads the retention vouchers of a collection. COBRORETEN links the collection to each
    ''' CODCOMPRARETEN and supplies currency and collection form, while COBRORETENCION supplies
    ''' date, concept, amounts and numbers. The collection filter applies to COBRORETEN and the
    ''' company filter to COBRORETENCION. The CODCOMPRARETEN values returned are the kind of key
    ''' DsRecorrerRetencion filters on.
    ''' </summary>
    Public Function DsRecorrerCodigoReten(ByVal codcobranza As Long, ByVal empcodigo As Long) As DataSet

        cnn = New SqlConnection
        ' This local ser shadows any outer one, so the connection is opened and closed through
        ' this method's own BD.ABD instance.
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""

        sql = "SELECT CRT.CODCOMPRARETEN, CRT.FECHA, CRT.CONCEPTO, CRT.VALORRENTA, CRT.VALORRENTA2, CRT.VALORIVA, " & _
        "CRT.MONTO, CRT.BASE, CRT.IMPORTE, CRT.RESPONSABLE, CRT.RUCCI, CRT.NUMCOMPRARETEN, " & _
        "CR.CODMONEDA, CR.CODFORCOBRO FROM COBRORETENCION CRT, COBRORETEN CR WHERE " & _
        "CRT.CODCOMPRARETEN = CR.CODCOMPRARETEN AND CR.CODCOBRANZA = @CODCOBRANZA" & _
        " AND CRT.CODEMPRESA = @EMPCODIGO "

        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@CODCOBRANZA", codcobranza)
        da.SelectCommand.Parameters.AddWithValue("@EMPCODIGO", empcodigo)
        ds = New DataSet
        ' Fill puts the rows into a table named Table in the new DataSet; an empty result still
        ' yields that table with its columns.
        da.Fill(ds)
        ' The DataSet holds no link to the connection, so it stays usable after the connection is
        ' closed here and passed to ser.Cerrar.
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds

    End Function
    ''' <summary>
    ''' Lists the retention types within one retention voucher, each with its amount and percentage,
    ''' and joins TIPORETENCION for the trimmed type number and description. A COBROTIPORETEN row
    ''' whose CODTIPORETEN has no TIPORETENCION row is left out by the join.
    ''' </summary>
    Public Function DsRecorrerRetencion(ByVal codcomprareten As Long, ByVal empcodigo As Long) As DataSet

        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CTR.CODCOMPRARETEN, " & _
        "CTR.CODTIPORETEN, RTRIM(TR.NUMTIPORETEN) AS NUMTIPORETEN, RTRIM(TR.DESTIPORETEN) AS DESTIPORETEN, " & _
        "CTR.IMPORTE, CTR.PORCENTAJE FROM COBROTIPORETEN CTR, TIPORETENCION TR WHERE CTR.CODEMPRESA = @EMPCODIGO" & _
        " AND CTR.CODCOMPRARETEN = @CODCOMPRARETEN AND CTR.CODTIPORETEN = TR.CODTIPORETEN ", cnn)
        da.SelectCommand.Parameters.AddWithValue("@EMPCODIGO", empcodigo)
        da.SelectCommand.Parameters.AddWithValue("@CODCOMPRARETEN", codcomprareten)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds

    End Function
    ''' <summary>
    ''' Loads the cheques received in a collection for a company, with trimmed bank and currency
    ''' numbers and descriptions, due date, amount, both exchange rates and drawer. BANCO and MONEDA
    ''' are inner-joined, so a cheque whose bank or currency code has no row there is not returned.
    ''' The WHERE clause uses only the collection and company codes.
    ''' </summary>
    Public Function DsCargarCheque(ByVal codcobranza As Long, ByVal codmoneda As Long, _
    ByVal codforcobro As Long, ByVal empcodigo As Long) As DataSet

        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CH.NUMCHEQUE, " & _
        "CH.CODBANCO, RTRIM(BA.NUMBANCO) AS NUMBANCO, RTRIM(BA.DESBANCO) AS DESBANCO, CH.CODMONEDA, RTRIM(MO.NUMMONEDA) AS NUMMONEDA, " & _
        "RTRIM(MO.DESMONEDA) AS DESMONEDA, CH.FECHAVCTO, CH.IMPORTE, CH.COTIZACION1, " & _
        "CH.COTIZACION2, CH.LIBRADOR, CH.CODFORCOBRO " & _
        "FROM CHEQUERECIBIDO CH, BANCO BA, MONEDA MO WHERE CH.CODEMPRESA = @EMPCODIGO" & _
        " AND CH.CODCOBRANZA = @CODCOBRANZA AND CH.CODBANCO = BA.CODBANCO AND CH.CODMONEDA = MO.CODMONEDA ", cnn)
        da.SelectCommand.Parameters.AddWithValue("@EMPCODIGO", empcodigo)
        da.SelectCommand.Parameters.AddWithValue("@CODCOBRANZA", codcobranza)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds

    End Function
    ''' <summary>
    ''' Loads the credit notes tied to a collection together with their voucher type number and
    ''' description. Rows are chosen by CODCOBRANZA alone, so the company code takes no part in the
    ''' query.
    ''' </summary>
    Public Function DsCargarNCredito(ByVal codcobranza As Long, ByVal codmoneda As Long, _
    ByVal codforcobro As Long, ByVal empcodigo As Long) As DataSet

        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT " & _
        "NC.NUMNOTACREDITO, NC.CODCOMPROBANTE, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
        "NC.CODCOBRANZA, NC.CODFORCOBRO, NC.CODMONEDA " & _
        "FROM NOTACREDITO NC, TIPOCOMPROBANTE TC WHERE NC.CODCOBRANZA = @CODCOBRANZA" & _
        " AND NC.CODCOMPROBANTE = TC.CODCOMPROBANTE ", cnn)
        da.SelectCommand.Parameters.AddWithValue("@CODCOBRANZA", codcobranza)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds

    End Function
    ''' <summary>
    ''' Loads the card entries of a collection, joined to TIPOTARJETA on CODTARJETA for the trimmed
    ''' card-type number and description. Like DsCargarNCredito, it selects by collection code only.
    ''' </summary>
    Public Function DsCargarTarjeta(ByVal codcobranza As Long, ByVal codmoneda As Long, _
    ByVal codforcobro As Long, ByVal empcodigo As Long) As DataSet

        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT TA.NUMTARJETA, " & _
        "TA.CODTARJETA, RTRIM(TT.NUMTIPOTARJE) AS NUMTIPOTARJE, RTRIM(TT.DESTARJETA) AS DESTARJETA, " & _
        "TA.CODCOBRANZA, TA.CODFORCOBRO, TA.CODMONEDA " & _
        "FROM TARJETA TA, TIPOTARJETA TT WHERE TA.CODCOBRANZA = @CODCOBRANZA" & _
        " AND TA.CODTARJETA = TT.CODTARJETA ", cnn)
        da.SelectCommand.Parameters.AddWithValue("@CODCOBRANZA", codcobranza)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds

    End Function
    ''' <summary>
    ''' Loads the DEFINIDOS rows of a collection with trimmed description, collection form and
    ''' currency. There is no join, so each DEFINIDOS row with that collection code comes back.
    ''' </summary>
    Public Function DsCargarDefinido(ByVal codcobranza As Long, ByVal codmoneda As Long, _
    ByVal codforcobro As Long, ByVal empcodigo As Long) As DataSet

        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT " & _
        "RTRIM(D.DESDEFINIDO) AS DESDEFINIDO, D.CODCOBRANZA, D.CODFORCOBRO, " & _
        "D.CODMONEDA FROM DEFINIDOS D " & _
        "WHERE D.CODCOBRANZA = @CODCOBRANZA ", cnn)
        da.SelectCommand.Parameters.AddWithValue("@CODCOBRANZA", codcobranza)
        ds = New DataSet
        da.Fill(ds)
        cnn.Close()
        ser.Cerrar(cnn)
        Return ds

    End Function

End Class
