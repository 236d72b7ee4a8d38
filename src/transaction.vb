Imports System.Data

''' <summary>
''' Each Shared method builds matching name and value arrays and passes them to a new connection.
''' All of them call spsyncdata_pc except retrievemaxcdid.
''' </summary>
Public Class transaction

    Public Shared Function transact(ByVal conn As String, ByVal tablename As String, ByVal branchid As String, ByVal warehouseid As String, ByVal branchtype As String) As String
        Dim con As New connection
        Dim param_name() As String = {"operation", "soperation", "tablename", "branchid", "warehouseid", "branchtype"}
        ' Implicit conversion turns the numeric literals into strings, so operation is sent as
        ' "0".
        Dim param_value() As String = {0, 0, tablename, branchid, warehouseid, branchtype}
        ' The Boolean from con.transact is converted to "True" or "False".
        Dim result As String = con.transact(conn, "spsyncdata_pc", param_name, param_value)
        Return result
    End Function
    Public Shared Function retrieve(ByVal conn As String, ByVal tagName As String, ByVal datecreatedsync As String, ByVal dateupdatedsync As String, ByVal dateapprovedsync As String, ByVal branchid As String, ByVal warehouseid As String, ByVal branchtype As String) As DataTable
        Dim con As New connection
        Dim param_name() As String = {"operation", "soperation", "tagname", "datecreatedsync", "dateupdatedsync", "dateapprovedsync", "branchid", "warehouseid", "branchtype"}
        ' Sends operation "3" with the three sync dates and returns the table filled by
        ' connection.retrieve.
        Dim param_value() As String = {3, 0, tagName, datecreatedsync, dateupdatedsync, dateapprovedsync, branchid, warehouseid, branchtype}
        Dim result As DataTable = con.retrieve(conn, "spsyncdata_pc", param_name, param_value)
        Return result
    End Function
    Public Shared Function insert(ByVal conn As String, ByVal tagName As String, ByVal tablename As String, ByVal dt As DataTable, ByVal branchid As String, ByVal warehouseid As String, ByVal branchtype As String) As String
        Dim con As New connection
        Dim param_name() As String = {"operation", "soperation", "tagname", "branchid", "warehouseid", "branchtype"}
        Dim param_value() As String = {4, 0, tagName, branchid, warehouseid, branchtype}

        ' The Boolean from PerformBulkCopy becomes the string "True" or "False", and
        ' Service.transact ignores it.
        Dim retval As String = con.PerformBulkCopy(conn, "spsyncdata_pc", param_name, param_value, tablename, dt)
        Return retval
    End Function
    Public Shared Function retrievedatesync(ByVal conn As String, ByVal tagName As String, ByVal branchid As String, ByVal warehouseid As String, ByVal branchtype As String) As DataTable
        Dim con As New connection
        Dim param_name() As String = {"operation", "soperation", "tagname", "branchid", "warehouseid", "branchtype"}
        ' Uses operation "5" with the same filters as insert, and no dates.
        Dim param_value() As String = {5, 0, tagName, branchid, warehouseid, branchtype}
        Dim result As DataTable = con.retrieve(conn, "spsyncdata_pc", param_name, param_value)
        Return result
    End Function
    Public Shared Function retrievemaxcdid(ByVal conn As String, ByVal branchid As String, ByVal warehouseid As String) As DataTable
        Dim con As New connection
        Dim param_name() As String = {"operation", "soperation", "branchid", "warehouseid"}
        ' This method calls spcashdisbursement_pc instead, sending soperation "9" and filtering
        ' only by branch and warehouse.
        Dim param_value() As String = {0, 9, branchid, warehouseid}
        Dim result As DataTable = con.retrieve(conn, "spcashdisbursement_pc", param_name, param_value)
        Return result
    End Function
End Class
