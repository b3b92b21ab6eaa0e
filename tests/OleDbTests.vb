Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports Xunit

' The OLE DB stand-in (stubs/OleDb) against the SQL Server stand-in, used the way WebSuite uses the open
' OleDbConnection in Session("cnGlobal"): adapters with OleDbCommandBuilder, scalars, readers, ? parameters.
Public Class OleDbTests

    Private Shared Function OpenConnection() As OleDbConnection
        Dim lo_Connection As New OleDbConnection("Provider=SQLOLEDB;" & ConnStr())
        lo_Connection.Open()
        Return lo_Connection
    End Function

    ' CopyTo's way: builder INSERT of new SecurityTable rows, builder UPDATE of one of them while the other stays,
    ' and a reader left open while a scalar runs on the same connection (as the Purchase Order page does).
    <Fact>
    Public Sub CommandBuilderInsertsAndUpdatesAndReaderStaysOpenBesideScalar()
        Dim ls_Employee As String = Unique("OLEDB")
        Dim lo_Connection As OleDbConnection = OpenConnection()
        Try
            Dim lo_Adapter As New OleDbDataAdapter("SELECT SecurityTable.* FROM SecurityTable WHERE 1=2", lo_Connection)
            Dim lo_Builder As New OleDbCommandBuilder(lo_Adapter)
            Dim lo_Table As New DataTable
            lo_Adapter.Fill(lo_Table)
            For Each li_Module As Integer In {0, 44}
                Dim lo_Row As DataRow = lo_Table.NewRow
                lo_Row("ModuleID") = li_Module
                lo_Row("EmployeeID") = ls_Employee
                lo_Row("Settings") = "|1|1|"
                lo_Table.Rows.Add(lo_Row)
            Next
            Assert.Equal(2, lo_Adapter.Update(lo_Table))

            lo_Adapter = New OleDbDataAdapter("SELECT SecurityTable.* FROM SecurityTable WHERE EmployeeID='" & ls_Employee & "'", lo_Connection)
            lo_Builder = New OleDbCommandBuilder(lo_Adapter)
            lo_Table = New DataTable
            Assert.Equal(2, lo_Adapter.Fill(lo_Table))
            lo_Table.Select("ModuleID=44")(0)("Settings") = "|0|0|"
            Assert.Equal(1, lo_Adapter.Update(lo_Table))

            Dim lo_Reader As IDataReader = New OleDbCommand("SELECT ModuleID, Settings FROM SecurityTable WHERE EmployeeID='" & ls_Employee & "' ORDER BY ModuleID", lo_Connection).ExecuteReader()
            Dim lo_Scalar As New OleDbCommand("SELECT Settings FROM SecurityTable WHERE EmployeeID = ? AND ModuleID = ?", lo_Connection)
            lo_Scalar.Parameters.AddWithValue("?", ls_Employee)
            lo_Scalar.Parameters.AddWithValue("?", 44)
            Dim lo_Seen As New List(Of String)
            While lo_Reader.Read()
                lo_Seen.Add(lo_Reader("ModuleID") & "=" & lo_Reader("Settings") & " " & lo_Scalar.ExecuteScalar())
            End While
            lo_Reader.Close()
            Assert.Equal({"0=|1|1| |0|0|", "44=|0|0| |0|0|"}, lo_Seen)
        Finally
            Dim lo_Delete As New OleDbCommand("DELETE FROM SecurityTable WHERE EmployeeID = ?", lo_Connection)
            lo_Delete.Parameters.AddWithValue("?", ls_Employee)
            lo_Delete.ExecuteNonQuery()
            lo_Connection.Close()
        End Try
    End Sub
End Class
