Imports System.Data.SqlClient
''' <summary>
''' Shared helpers for SQL Server lookups and for removing duplicates from a list.
''' GetBatchDateReceive runs a parameterized LIKE query and returns the first matching batch's
''' receive value. bdQuickFind builds a SELECT from caller-supplied column and table names, filters
''' by one or two parameter values, and returns the first row's columns joined with "|".
''' MakeArUnique touches no database. Each query function opens and closes its own connection from
''' the string it is given.
''' </summary>
Public Class WordDocCreator
    Private Const q As String = "'"
    ''' <summary>
    ''' With no declared return type, the result is an Object: the first row's column when a row
    ''' matches, or 0 both when no row matches and when any exception occurs, so callers cannot tell
    ''' those cases apart.
    ''' </summary>
    Shared Function GetBatchDateReceive(ByVal conStr As String, ByVal xBatchNo As String)
        Dim xCon As New SqlConnection(conStr)
        Try


            Dim dbDataSet As New DataSet
            xCon.Open()
            ' LIKE lets wildcards in the batch number, such as "B1%", match several batches, and
            ' without ORDER BY which row comes first is not fixed.
            Dim xstr = "Select dBatchReceive from tblBatchSummary where tBatchNo like @BatchNo"
            Dim xcmd As New SqlCommand

            xcmd = New SqlCommand(xstr, xCon)
            ' A Nothing batch number is sent as an empty string.
            xcmd.Parameters.AddWithValue("@BatchNo", If(xBatchNo, String.Empty))

            Dim xAdapter As New SqlDataAdapter(xcmd)
            xAdapter.Fill(dbDataSet, "Batches")

            If dbDataSet.Tables("Batches").Rows.Count > 0 Then
                Return dbDataSet.Tables("Batches").Rows(0)(0)

            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        Finally
            ' Runs on every path, including both Return statements inside Try.
            xCon.Close()
        End Try

    End Function

    ''' <summary>
    ''' Assigning to a Hashtable key overwrites an earlier equal key, so each value is kept once,
    ''' e.g. {"a","b","a"} gives two entries. Their order follows the hash table, not the input.
    ''' Each element is read as a String, and a Nothing element throws because Hashtable keys cannot
    ''' be null.
    ''' </summary>
    Shared Function MakeArUnique(ByVal xAr As ArrayList)
        Dim source As ArrayList = New ArrayList(xAr)
        Dim i As String
        Dim hash As Hashtable = New Hashtable
        For Each i In source
            hash.Item(i) = Nothing
        Next
        Dim uniqueValues As ArrayList = New ArrayList(hash.Keys)
        Return uniqueValues
    End Function

    Shared Function bdQuickFind(ByVal xConStr As String, ByVal xField As String, ByVal xValue As String, ByVal xTable As String, ByVal xField1 As String, _
                                ByVal xValue1 As String, Optional ByVal yField As String = Nothing, Optional ByVal yField1 As String = Nothing) As String
        'Intelligent quick find  of field not just the first 1 for bdDoSelect()
        Dim xRetString As String
        Dim xSearchType As String
        'xValue the value to search for
        'xField1 is any other field in the table needed for int where clause
        'xTable is the table to look at
        'Retuen the single value - may be a field with the | in between

        Dim xCon As New SqlConnection(xConStr)

        ' xSearchType is a String, so the mode numbers 1 to 6 are stored as text.
        xSearchType = Nothing
        xRetString = Nothing
        'Search for Field only
        Try


            xCon.Open()
            Dim xcmd As New SqlCommand
            ' The mode comes from which names are filled: xField alone gives 1, and xField with
            ' xField1 gives 3, filtering on both values. Len(Nothing) is 0, and "" equals Nothing
            ' in VB. When several tests pass, the last one wins. When none pass, xcmd has no text
            ' and ExecuteReader throws into the Catch.
            If Len(xField) > 1 And xField1 = Nothing And yField = Nothing And yField1 = Nothing Then xcmd = New SqlCommand("Select " & xField & " from " & xTable & " Where " & xField & " = @Value", xCon) : xSearchType = 1
            'Search for multiple Field but 1 reply only
            If Len(xField) > 1 And xField1 = Nothing And Len(yField) > 0 And yField1 = Nothing Then xcmd = New SqlCommand("Select " & xField & ", " & yField & " from " & xTable & " Where " & xField & " = @Value", xCon) : xSearchType = 2
            'Search for 2 field criteria with 1 reply only
            If Len(xField) > 1 And Len(xField1) > 1 And yField1 = Nothing And yField = Nothing Then xcmd = New SqlCommand("Select " & xField & ", " & xField1 & " from " & xTable & " Where(" & xField & " = @Value And " & xField1 & " = @Value1)", xCon) : xSearchType = 3
            'Search for 2 field criteria with 1 reply only
            If Len(xField) > 1 And Len(xField1) > 1 And yField1 = Nothing And Len(yField) > 0 Then xcmd = New SqlCommand("Select " & xField & ", " & xField1 & ", " & yField & " from " & xTable & " Where(" & xField & " = @Value And " & xField1 & " = @Value1)", xCon) : xSearchType = 4
            'Search for 2 field criteria with 1 reply only
            If Len(xField) > 1 And Len(xField1) > 1 And Len(yField1) > 0 And Len(yField) > 0 Then xcmd = New SqlCommand("Select " & xField & ", " & xField1 & ", " & yField & ", " & yField1 & " from " & xTable & " Where(" & xField & " = @Value And " & xField1 & " = @Value1)", xCon) : xSearchType = 5
            'Search for one field with 2 returned fields
            If Len(xField) > 1 And Len(xField1) = 0 And Len(yField1) > 0 And Len(yField) > 0 Then xcmd = New SqlCommand("Select " & xField & ", " & yField & ", " & yField1 & " from " & xTable & " Where(" & xField & " = @Value)", xCon) : xSearchType = 6
            ' Both parameters are always added, even when the query does not use @Value1.
            xcmd.Parameters.AddWithValue("@Value", If(xValue, String.Empty))
            xcmd.Parameters.AddWithValue("@Value1", If(xValue1, String.Empty))


            Dim xDBReader As SqlDataReader
            xDBReader = xcmd.ExecuteReader()
            ' Only the first row is read, because Return sits inside the loop. For example, mode 4
            ' with values A, B and C returns "A|B|C".
            If xDBReader.HasRows Then
                While xDBReader.Read()
                    Select Case xSearchType
                        Case 1
                            xRetString = xDBReader(xField) & ""
                        Case 2
                            xRetString = xDBReader(xField) & "|" & xDBReader(yField) & ""
                        Case 3
                            xRetString = xDBReader(xField) & "|" & xDBReader(xField1) & ""
                        Case 4
                            xRetString = xDBReader(xField) & "|" & xDBReader(xField1) & "|" & xDBReader(yField) & ""
                        Case 5
                            xRetString = xDBReader(xField) & "|" & xDBReader(xField1) & "|" & xDBReader(yField) & "|" & xDBReader(yField1) & ""
                        Case 6
                            xRetString = xDBReader(xField) & "|" & xDBReader(yField) & "|" & xDBReader(yField1) & ""
                    End Select
                    xDBReader.Close()
                    xCon.Close()
                    Return xRetString
                End While
            Else
                ' Finding no row returns an empty string, unlike an error, which reaches the
                ' Catch.
                xDBReader.Close()
                xCon.Close()
                Return String.Empty
            End If
            xDBReader.Close()
            xCon.Close()
        Catch ex As Exception
            ' After the message box the function falls through and returns Nothing.
            MsgBox("Problem finding - " & xField & " - " & ex.ToString)
        Finally
            xCon.Close()
        End Try


    End Function

End Class
