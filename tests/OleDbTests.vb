Imports System.Data.OleDb
Imports Xunit

' The OLE DB stand-in (stubs/OleDb) against the SQL Server stand-in, used the way WebSuite uses the open
' OleDbConnection in Session("cnGlobal"): adapters with OleDbCommandBuilder, scalars, readers, ? parameters.
Public Class OleDbTests

    Private Shared Function OpenConnection() As OleDbConnection
        Dim lo_Connection As New OleDbConnection("Provider=SQLOLEDB;Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("BQ_SQL_PORT"), "1433") & ";Initial Catalog=BQDATA;User ID=bqsa;Password=bqsa")
        lo_Connection.Open()
        Return lo_Connection
    End Function

    ' CopyTo's way (CopyTo.aspx.vb:93-136): builder INSERT of new SecurityTable rows, builder UPDATE of one of them
    ' while the other stays, and a reader left open while a scalar runs on the same connection (PM:81/116).
    <Fact>
    Public Sub CommandBuilderInsertsAndUpdatesAndReaderStaysOpenBesideScalar()
        Dim ls_Employee As String = "OLEDB" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Using lo_Connection As OleDbConnection = OpenConnection()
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
            End Try
        End Using
    End Sub

    ' FP_SavePOWithDetails' way (ProjectManagementModulePurchaseOrderPurchaseOrder.aspx.vb:348-415): the builder's
    ' INSERT carries GUID, date and -1/0 columns, and a column left unset goes in as NULL of the column's type.
    <Fact>
    Public Sub CommandBuilderInsertsTypedValuesAndNulls()
        Dim lo_POID As Guid = Guid.NewGuid
        Using lo_Connection As OleDbConnection = OpenConnection()
            Try
                Dim lo_Adapter As New OleDbDataAdapter("SELECT * FROM PurchaseOrder WHERE 1 = 2 ;", lo_Connection)
                Dim lo_Builder As New OleDbCommandBuilder(lo_Adapter)
                Dim lo_Table As New DataTable
                lo_Adapter.Fill(lo_Table)
                Dim lo_Row As DataRow = lo_Table.NewRow
                lo_Row("POID") = lo_POID
                lo_Row("PONumber") = "OLEDB-" & lo_POID.ToString.Substring(0, 8)
                lo_Row("PODate") = New Date(2024, 3, 1)
                lo_Row("IsInActive") = -1
                lo_Table.Rows.Add(lo_Row)
                lo_Adapter.Update(lo_Table)

                Dim lo_Check As New OleDbCommand("SELECT PODate, IsInActive, POMemo FROM PurchaseOrder WHERE POID = ?", lo_Connection)
                lo_Check.Parameters.AddWithValue("?", lo_POID)
                Dim lo_Reader As IDataReader = lo_Check.ExecuteReader()
                Assert.True(lo_Reader.Read())
                Assert.Equal(New Date(2024, 3, 1), CDate(lo_Reader("PODate")))
                Assert.Equal(-1, CInt(lo_Reader("IsInActive")))
                Assert.True(lo_Reader.IsDBNull(2))
                lo_Reader.Close()
            Finally
                Dim lo_Delete As New OleDbCommand("DELETE FROM PurchaseOrder WHERE POID = ?", lo_Connection)
                lo_Delete.Parameters.AddWithValue("?", lo_POID)
                lo_Delete.ExecuteNonQuery()
            End Try
        End Using
    End Sub
End Class
