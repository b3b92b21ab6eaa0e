Imports System.Data
Imports System.Data.OleDb
Imports System.Web

' Data access of the WebSuite pages: every statement runs on the connection it is given (the
' session's Session("cnGlobal")), which is opened first when it is closed.
Public Module mdlGDataAccess

    Private Sub gp_OpenConnection(ByVal cn As OleDbConnection)
        If cn.State <> ConnectionState.Open Then cn.Open()
    End Sub

    ' Fills a stand-alone table (no DataSet, empty TableName) with the rows of a query.
    Private Function ff_Fill(ByVal cn As OleDbConnection, ByVal ps_SQL As String) As DataTable
        gp_OpenConnection(cn)
        Dim ldt As New DataTable
        Using lo_Adapter As New OleDbDataAdapter(ps_SQL, cn)
            lo_Adapter.Fill(ldt)
        End Using
        Return ldt
    End Function

    ' First column of the first row as text: "" for no row or NULL, GUIDs without braces, Booleans
    ' as "-1"/"0". With ps_ReturnType "Double" the value is a number (0 for no row or NULL).
    ' Any statement can be run; for one that returns no rows the result is "".
    Public Function gf_ExecuteQueryScalar(ByVal ps_SQL As String, ByVal cn As OleDbConnection, Optional ByVal ps_ReturnType As String = "String") As Object
        gp_OpenConnection(cn)
        Dim lo_Value As Object
        Using lo_Command As New OleDbCommand(ps_SQL, cn)
            lo_Value = lo_Command.ExecuteScalar()
        End Using
        If String.Equals(ps_ReturnType, "Double", StringComparison.OrdinalIgnoreCase) Then
            If lo_Value Is Nothing OrElse IsDBNull(lo_Value) OrElse CStr(lo_Value) = "" Then Return 0.0R
            Return CDbl(lo_Value)
        End If
        Return gf_ValueToText(lo_Value)
    End Function

    ' The text form of a value read from the data file, as gf_ExecuteQueryScalar returns it.
    Public Function gf_ValueToText(ByVal po_Value As Object) As String
        If po_Value Is Nothing OrElse IsDBNull(po_Value) Then Return ""
        If TypeOf po_Value Is Guid Then Return CType(po_Value, Guid).ToString()
        If TypeOf po_Value Is Boolean Then Return CStr(CInt(CBool(po_Value)))
        Return CStr(po_Value)
    End Function

    ' Runs a statement that returns no rows; gives the number of rows affected.
    Public Function gf_ExecuteQuery(ByVal cn As OleDbConnection, ByVal ps_SQL As String) As Integer
        gp_OpenConnection(cn)
        Using lo_Command As New OleDbCommand(ps_SQL, cn)
            Return lo_Command.ExecuteNonQuery()
        End Using
    End Function

    ' The rows of a query as a reader. The rows are read in full first, so the connection is free
    ' for other commands while the reader is open.
    Public Function gf_ExecuteReader(ByVal ps_SQL As String, ByVal cn As OleDbConnection) As IDataReader
        Return ff_Fill(cn, ps_SQL).CreateDataReader()
    End Function

    ' Closes a reader; Nothing and a reader already closed are accepted.
    Public Sub gp_CloseReader(ByVal pr As IDataReader)
        If pr IsNot Nothing AndAlso Not pr.IsClosed Then pr.Close()
    End Sub

    ' With pb_AllRecords, the first pi_MaxRecords rows (all rows when pi_MaxRecords is 0 or less);
    ' otherwise page pi_PageIndex (0-based) of pi_PageSize rows.
    Public Function gf_GetDataTable(ByVal cn As OleDbConnection, ByVal ps_SQL As String, ByVal pi_PageIndex As Integer, ByVal pi_PageSize As Integer, ByVal pi_MaxRecords As Integer, ByVal pb_AllRecords As Boolean) As DataTable
        Dim ldt As DataTable = ff_Fill(cn, ps_SQL)
        Dim li_First, li_Count As Integer
        If pb_AllRecords Then
            li_First = 0
            li_Count = If(pi_MaxRecords > 0, pi_MaxRecords, ldt.Rows.Count)
        Else
            li_First = Math.Max(pi_PageIndex, 0) * pi_PageSize
            li_Count = pi_PageSize
        End If
        For li_Row As Integer = ldt.Rows.Count - 1 To 0 Step -1
            If li_Row < li_First OrElse li_Row >= li_First + li_Count Then ldt.Rows.RemoveAt(li_Row)
        Next
        ldt.AcceptChanges()
        Return ldt
    End Function

    ' All rows of a query in a stand-alone table (no DataSet, empty TableName), so that callers can
    ' add it to a DataSet of their own.
    Public Function gf_GetDataTable2(ByVal cn As OleDbConnection, ByVal ps_SQL As String, Optional ByVal pb_Flag As Boolean = True) As DataTable
        Return ff_Fill(cn, ps_SQL)
    End Function

    ' The rows of a query on the session's connection.
    Public Function gf_GetDataRows(ByVal ps_SQL As String) As DataRowCollection
        Return ff_Fill(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), ps_SQL).Rows
    End Function

    ' Runs a parameterised statement (? markers, values in order) and gives its rows.
    Friend Function gf_GetParamTable(ByVal cn As OleDbConnection, ByVal ps_SQL As String, ByVal ParamArray pa_Values() As Object) As DataTable
        gp_OpenConnection(cn)
        Dim ldt As New DataTable
        Using lo_Command As OleDbCommand = ff_ParamCommand(cn, ps_SQL, pa_Values)
            Using lo_Reader As IDataReader = lo_Command.ExecuteReader()
                For li_Col As Integer = 0 To lo_Reader.FieldCount - 1
                    ldt.Columns.Add(lo_Reader.GetName(li_Col), lo_Reader.GetFieldType(li_Col))
                Next
                While lo_Reader.Read()
                    Dim la_Row(lo_Reader.FieldCount - 1) As Object
                    lo_Reader.GetValues(la_Row)
                    ldt.Rows.Add(la_Row)
                End While
            End Using
        End Using
        Return ldt
    End Function

    ' Runs a parameterised statement that returns no rows; gives the number of rows affected.
    Friend Function gf_ExecuteParamQuery(ByVal cn As OleDbConnection, ByVal ps_SQL As String, ByVal ParamArray pa_Values() As Object) As Integer
        gp_OpenConnection(cn)
        Using lo_Command As OleDbCommand = ff_ParamCommand(cn, ps_SQL, pa_Values)
            Return lo_Command.ExecuteNonQuery()
        End Using
    End Function

    Private Function ff_ParamCommand(ByVal cn As OleDbConnection, ByVal ps_SQL As String, ByVal pa_Values() As Object) As OleDbCommand
        Dim lo_Command As New OleDbCommand(ps_SQL, cn)
        For li_Index As Integer = 0 To pa_Values.Length - 1
            lo_Command.Parameters.AddWithValue("?", If(pa_Values(li_Index), DBNull.Value))
        Next
        Return lo_Command
    End Function

End Module
