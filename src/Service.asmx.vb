Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web.HttpContext

''' <summary>
''' ASMX web service whose web methods pass their arguments to the Shared methods of transaction.
''' Every web method catches all exceptions and returns the text "failed : " followed by the message
''' instead of raising a SOAP fault, so a client has to check the returned string for that prefix.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function retrieve(ByVal conn As String, ByVal tagname As String, ByVal datecreatedsync As String, ByVal dateupdatedsync As String, ByVal dateapprovedsync As String, ByVal branchid As String, ByVal warehouseid As String, ByVal branchtype As String) As String
        Try
            Return convertToJSON(transaction.retrieve(conn, tagname, datecreatedsync, dateupdatedsync, dateapprovedsync, branchid, warehouseid, branchtype))
        Catch ex As Exception
            Dim str As String = "failed : " & ex.Message
            Return str
        End Try
    End Function

    <WebMethod()> _
    Public Function transact(ByVal conn As String, ByVal tagname As String, ByVal jsonstring As String, ByVal branchid As String, ByVal warehouseid As String, ByVal branchtype As String) As String
        Try
            ' Newtonsoft builds the columns from the property names of the JSON objects, so
            ' jsonstring must be an array of flat objects. Malformed JSON throws here and is
            ' returned as a "failed : ..." reply.
            Dim jsontable As DataTable = JsonConvert.DeserializeObject(Of DataTable)(jsonstring)
            ' Tag names must match exactly, including case and the trailing " : ". Each known tag
            ' picks the name of the table-valued parameter given to transaction.insert; for
            ' example, "CASH IN : " sends the rows as cashflow_pc_type. The three cash tags share
            ' one parameter name.
            If tagname.Equals("CASH IN : ") Or tagname.Equals("CASH TRANSFER : ") Or tagname.Equals("CASH RETURN : ") Then
                transaction.insert(conn, tagname, "cashflow_pc_type", jsontable, branchid, warehouseid, branchtype)

            ElseIf tagname.Equals("CASH DISBURSEMENT : ") Then
                ' Only the disbursement tag skips the database call for an empty array, and the
                ' method still returns "success" in that case.
                If jsontable.Rows.Count <> 0 Then
                    transaction.insert(conn, tagname, "cashdisbursement_pc_type", jsontable, branchid, warehouseid, branchtype)
                End If
            ElseIf tagname.Equals("EXPENSES : ") Then
                transaction.insert(conn, tagname, "expenses_pc_type", jsontable, branchid, warehouseid, branchtype)
            ElseIf tagname.Equals("ACCOUNTS : ") Then
                transaction.insert(conn, tagname, "warehouses_pc_type", jsontable, branchid, warehouseid, branchtype)
            ElseIf tagname.Equals("VENDORS : ") Then
                transaction.insert(conn, tagname, "vendor_pc_type", jsontable, branchid, warehouseid, branchtype)
            Else
                ' Trim changes only the message; the checks above compare the untrimmed tag.
                Throw New Exception("Unknown tagname : " & tagname.Trim)
            End If
            ' The value returned by transaction.insert is never checked, so "success" only means
            ' that no exception was raised.
            Return "success"
        Catch ex As Exception
            Dim str As String = "failed : " & ex.Message
            Return str
        End Try
    End Function

    <WebMethod()> _
    Public Function getdatesync(ByVal conn As String, ByVal tagname As String, ByVal branchid As String, ByVal warehouseid As String, ByVal branchtype As String) As String
        Try
            Return convertToJSON(transaction.retrievedatesync(conn, tagname, branchid, warehouseid, branchtype))
        Catch ex As Exception
            Dim str As String = "failed : " & ex.Message
            Return str
        End Try
    End Function

    ''' <summary>
    ''' Parses JSON by hand. It strips the brackets, splits the objects on "}", takes column names
    ''' from the first object only, and then fills one row per object, with every value stored as a
    ''' string and its quotes removed.
    ''' </summary>
    Private Function ConvertJSONToDataTable(ByVal jsonString As String) As DataTable
        Dim dt As DataTable = New DataTable()

        'Remove [ ] characters
        jsonString = jsonString.Replace("[", "").Replace("]", "")

        'Split in to array by } character
        Dim arr As String() = jsonString.Split(New Char() {"}"c})

        Dim oCreatedColumn As Generic.List(Of String) = New Generic.List(Of String)

        'Loop will be execeuted once to get all columns
        For Each row As String In arr
            Dim arrColumns As String() = row.Replace("{", "").Replace("}", "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

            'Get all columns by looping
            For Each col As String In arrColumns

                Try
                    Dim idx As Integer = col.IndexOf(":")
                    ' idx - 1 drops the closing quote before the colon. For "a":"1" the colon is
                    ' at index 3, so Substring(0, 2) gives "a and the Replace below strips the
                    ' leading quote.
                    Dim cName As String = col.Substring(0, idx - 1)
                    Dim cValue As String = col.Substring(idx + 1)
                    If Not oCreatedColumn.Contains(cName) Then
                        oCreatedColumn.Add(cName.Replace("""", ""))
                    End If
                Catch ex As Exception
                    'Catch any column parsing error
                    Throw New Exception(String.Format("Error Parsing Column Name : {0}", col))
                End Try

            Next

            'break out of the loop after first row
            Exit For
        Next

        'Create Column in DataTable
        For Each col As String In oCreatedColumn
            dt.Columns.Add(col)
        Next

        'Loop trhough all rows
        For Each row As String In arr
            'Remove { and } since row object are seperated by },{ 

            Dim arrColumns As String() = row.Replace("{", "").Replace("}", "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

            Dim dr As DataRow = dt.NewRow()

            For Each col As String In arrColumns

                ' A field that fails to parse, or that names a column not found in the first
                ' object, is left unset without any error.
                Try
                    Dim idx As Integer = col.IndexOf(":")
                    Dim cName As String = col.Substring(0, idx - 1).Replace("""", "")
                    Dim cValue As String = col.Substring(idx + 1).Replace("""", "")
                    dr(cName) = cValue

                Catch ex As Exception

                End Try

            Next
            dt.Rows.Add(dr)
        Next
        ' Splitting on "}" always leaves one segment after the last brace. For example,
        ' [{"a":"1"},{"a":"2"}] splits into {"a":"1", then ,{"a":"2", then an empty segment, so
        ' three rows are added and the empty third row is removed here. Empty input also gives a
        ' single empty segment, and so an empty table.
        dt.Rows.RemoveAt(dt.Rows.Count - 1)
        Return dt
    End Function

    ''' <summary>
    ''' Turns each row into a dictionary from the trimmed column name to a string value, then
    ''' serializes the whole list as one JSON array.
    ''' </summary>
    Private Function convertToJSON(ByVal dTable As DataTable) As String
        Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
        Dim parentRow As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))()
        Dim childRow As Dictionary(Of String, Object) = Nothing
        Dim col As DataColumn

        For Each row As DataRow In dTable.Rows
            childRow = New Dictionary(Of String, Object)()

            For Each col In dTable.Columns
                ' Columns with these names, compared after trimming, are treated as dates and
                ' written in the MM/dd/yyyy HH:mm:ss pattern, with a 24-hour clock.
                If col.ColumnName.Trim = "datecreated" Or col.ColumnName.Trim = "dateupdated" Or col.ColumnName.Trim = "dateupdate" Or col.ColumnName.Trim = "dateapproved" Or col.ColumnName.Trim = "cddate" Or col.ColumnName.Trim = "actualdate" Or col.ColumnName.Trim = "cashindate" Then
                    ' A DBNull value gives "", which VB counts as equal to Nothing. Empty dates
                    ' therefore take the Else branch and are sent as empty strings rather than
                    ' reaching Convert.ToDateTime.
                    If row(col).ToString <> Nothing Then
                        childRow.Add(col.ColumnName.Trim, Convert.ToDateTime(row(col)).ToString("MM/dd/yyyy HH:mm:ss"))
                    Else
                        childRow.Add(col.ColumnName.Trim, row(col).ToString)
                    End If

                Else
                    ' Dictionary.Add throws if two column names are the same after trimming; the
                    ' web method turns that into a "failed" reply.
                    childRow.Add(col.ColumnName.Trim, row(col).ToString)
                End If
            Next
            parentRow.Add(childRow)
        Next
        ' Raises the serializer's default length limit so that large tables are not rejected.
        serializer.MaxJsonLength = Integer.MaxValue
        Return serializer.Serialize(parentRow)
    End Function

End Class
