' Fills Windows Forms combo boxes from SQL Server and resets their selection. The fill routines
' build one SELECT that gives the key column as Id and the display column as DDD. They put
' optional marker rows from the Alls table in front of it with UNION ALL, wrap it in an outer
' query ordered by SortOrder, and bind the result with DisplayMember DDD and ValueMember Id. Each
' marker row has a fixed negative Id: -99999 for the select prompt, -9999 for All, -9998 for
' Custom, -9997 for Blank and -9996 for NonBlanks. Callers and ucboAll can match these Ids through
' SelectedValue.
Imports System.Data.SqlClient
Imports System.Data.OleDb

Namespace PosSync
Module mdlCombo

    ''' <summary>
    ''' Each table row gets SortOrder -1 and each marker row gets its own Id as SortOrder. With
    ''' ascending SortOrder the markers come first, in the order -99999, -9999, -9998, -9997, -9996,
    ''' and the table rows follow. Each marker appears once per row of Alls. Pass tranObj when
    ''' conval has an open transaction, because SqlClient will not run a command on such a
    ''' connection unless the command is enlisted in it.
    ''' </summary>
    Public Sub ucboFillBySort(ByVal strBoundColumn As String, ByVal strlistField As String, _
                                ByVal strTable As String, ByVal cbo As Windows.Forms.ComboBox, _
                                ByVal conval As SqlClient.SqlConnection, Optional isAddAll As Boolean = False, _
                                Optional isAddCustom As Boolean = False, _
                                Optional isAddSelect As Boolean = True, _
                                Optional isAddBlank As Boolean = False, _
                                Optional isAddNonBlank As Boolean = False, _
                                Optional SortOrderField As String = "2", _
                                Optional SortType As String = "Asc", _
                                Optional SortOrderFieldNotInDBC As String = "", _
                                Optional tranObj As SqlTransaction = Nothing)

        Dim strQry As String
        ' With no SortOrderFieldNotInDBC, rows are placed by SortOrder first and by SortOrderField
        ' second.
        If SortOrderFieldNotInDBC = "" Then

            strQry = "SELECT " & _
               strCSV(strBoundColumn & " as Id", strlistField & " as DDD") & _
               " ,-1 AS SortOrder ," & SortOrderField & _
               " as dataSortOrderField" & _
               " FROM " & strTable

            If isAddAll = True Then
                ' Each marker is added in front of the query text, but that text order has no
                ' effect; only the outer ORDER BY on SortOrder decides where the markers appear.
                strQry = "SELECT " & -9999L & _
                   " AS Id, 'All' AS DDD, " & -9999L & " AS SortOrder ,'" & -9999L & "' as dataSortOrderField FROM Alls UNION ALL " & strQry

            End If

            If isAddCustom = True Then
                strQry = "SELECT " & -9998L & " AS Id,'(Custom...)' AS DDD, " & -9998L & " AS SortOrder,'" & -9998L & "' as dataSortOrderField FROM Alls UNION ALL " & strQry
            End If

            If isAddBlank = True Then
                strQry = "SELECT " & -9997L & " AS Id,'(Blank)' AS DDD, " & -9997L & " AS SortOrder,'" & -9997L & "' as dataSortOrderField FROM Alls UNION ALL " & strQry
            End If

            If isAddNonBlank = True Then
                strQry = "SELECT " & -9996L & " AS Id,'(NonBlanks)' AS DDD, " & -9996L & " AS SortOrder,'" & -9996L & "' as dataSortOrderField FROM Alls UNION ALL " & strQry
            End If

            If isAddSelect = True Then
                strQry = "SELECT " & -99999L & " AS Id,'--SELECT--' AS DDD, " & -99999L & " AS SortOrder,'" & -99999L & "' as dataSortOrderField FROM Alls UNION ALL " & strQry
            End If

            strQry = "SELECT Id,DDD FROM (" & strQry & ") as Qry ORDER BY SortOrder ASC"
            ' The default "2" is a column position, so table rows are then sorted by DDD. A column
            ' name is sorted by through its alias dataSortOrderField, as the outer query has no other.
            strQry = strQry & "," & If(IsNumeric(SortOrderField), SortOrderField, "dataSortOrderField") & " " & SortType

        Else

            ' Here the table rows take their SortOrder from SortOrderFieldNotInDBC, so markers and
            ' table rows share one sort key and there is no second key. With SortType "Asc" the
            ' markers come before rows whose key is above -9996. With "Desc" they fall below those
            ' rows, and the select prompt comes last.
            strQry = "SELECT " & _
                  strCSV(strBoundColumn & " as Id", strlistField & " as DDD") & _
                  " ," & SortOrderFieldNotInDBC & " AS SortOrder " & _
                  " FROM " & strTable

            If isAddAll = True Then
                strQry = "SELECT " & -9999L & _
                   " AS Id, 'All' AS DDD, " & -9999L & " AS SortOrder " & " FROM Alls UNION ALL " & strQry

            End If

            If isAddCustom = True Then
                strQry = "SELECT " & -9998L & " AS Id,'(Custom...)' AS DDD, " & -9998L & " AS SortOrder FROM Alls UNION ALL " & strQry
            End If

            If isAddBlank = True Then
                strQry = "SELECT " & -9997L & " AS Id,'(Blank)' AS DDD, " & -9997L & " AS SortOrder FROM Alls UNION ALL " & strQry
            End If

            If isAddNonBlank = True Then
                strQry = "SELECT " & -9996L & " AS Id,'(NonBlanks)' AS DDD, " & -9996L & " AS SortOrder FROM Alls UNION ALL " & strQry
            End If

            If isAddSelect = True Then
                strQry = "SELECT " & -99999L & " AS Id,'--SELECT--' AS DDD, " & -99999L & " AS SortOrder FROM Alls UNION ALL " & strQry
            End If

            strQry = "SELECT Id,DDD FROM (" & strQry & ") as Qry ORDER BY SortOrder " & SortType

        End If

        Dim conSqlCmd As SqlClient.SqlCommand
        If tranObj Is Nothing Then
            conSqlCmd = New SqlClient.SqlCommand(strQry, conval)
        Else
            conSqlCmd = New SqlClient.SqlCommand(strQry, conval, tranObj)
        End If

        Dim conSqlDtr As New SqlClient.SqlDataAdapter(conSqlCmd)

        Dim dsSql As New DataSet

        ' If conval is closed, Fill opens it and closes it again when done.
        conSqlDtr.Fill(dsSql)
        ' Items can't be cleared while a DataSource from an earlier fill is set.
        cbo.DataSource = Nothing
        cbo.Items.Clear()
        ' Tables(0) is the single result set of the query, and binding it replaces any earlier
        ' items.
        cbo.DataSource = dsSql.Tables(0)
        cbo.DisplayMember = "DDD"
        cbo.ValueMember = "Id"

        conSqlCmd.Dispose()
        conSqlDtr.Dispose()
        dsSql.Dispose()

    End Sub

    ''' <summary>
    ''' Unlike ucboFillBySort, the column expressions get no alias here, so strBoundColumn and
    ''' strlistField must themselves produce columns named Id and DDD for the outer query. The All
    ''' marker takes its text from the Description column of Alls, and this routine offers no select
    ''' prompt.
    ''' </summary>
    Public Sub ucbofillAdvanced(ByVal strBoundColumn As String, _
                                ByVal strlistField As String, _
                                ByVal strTable As String, _
                                ByVal cbo As Windows.Forms.ComboBox, _
                                ByVal conStr As SqlClient.SqlConnection, _
                                Optional isAddAll As Boolean = False, _
                                Optional isAddCustom As Boolean = False, _
                                  Optional isAddBlank As Boolean = False, _
                                           Optional isAddNonBlank As Boolean = False, _
                             Optional SortOrderField As String = "''", _
                                          Optional SortType As String = "Asc")

        Dim dsSql As DataSet
        Dim dvSql As DataView
        Dim strQry As String

        strQry = "SELECT " & _
                 strCSV(strBoundColumn, strlistField) & _
                 " ,-1 AS SortOrder ," & SortOrderField & _
                 " as dataSortOrderField" & _
                 " FROM " & strTable

        If isAddAll = True Then
            strQry = "SELECT -9999 AS Id, Description AS DDD, -9999 AS SortOrder ,'-9999' as dataSortOrderField FROM Alls UNION ALL " & strQry
        End If

        If isAddCustom = True Then
            strQry = "SELECT -9998 AS Id,'(Custom...)' AS DDD, -9998 AS SortOrder,'-9998' as dataSortOrderField FROM Alls UNION ALL " & strQry
        End If

        If isAddBlank = True Then
            strQry = "SELECT -9997 AS Id,'(Blanks)' AS DDD, -9997 AS SortOrder,'-9997' as dataSortOrderField FROM Alls UNION ALL " & strQry
        End If

        If isAddNonBlank = True Then
            strQry = "SELECT -9996 AS Id,'(NonBlanks)' AS DDD, -9996 AS SortOrder,'-9996' as dataSortOrderField FROM Alls UNION ALL " & strQry
        End If

        strQry = "SELECT Id,DDD,SortOrder,dataSortOrderField FROM (" & strQry & ") as Qry ORDER BY SortOrder"
        ' The default "''" gives every table row the same constant dataSortOrderField, so the
        ' second sort key falls back to column position 2, which is DDD.
        If SortOrderField = "''" Then
            strQry = strQry & ",2 " & SortType
        Else
            strQry = strQry & ",dataSortOrderField " & SortType
        End If

        Dim conSqlCmd As New SqlClient.SqlCommand(strQry, conStr)
        Dim conSqlDtr As New SqlClient.SqlDataAdapter(conSqlCmd)

        dsSql = New DataSet

        conSqlDtr.Fill(dsSql)

        ' The DataView sorts the filled rows again. In the default case SortType applies only to
        ' DDD, and SortOrder stays ascending. Otherwise SortOrder is not used, so the marker rows
        ' land wherever their '-9999'-style values fall among the dataSortOrderField values.
        ' OriginalRows includes every filled row, because Fill accepts its changes.
        If SortOrderField = "''" Then
            dvSql = New DataView(dsSql.Tables(0), "", "SortOrder,DDD " & SortType, DataViewRowState.OriginalRows)
        Else
            dvSql = New DataView(dsSql.Tables(0), "", "dataSortOrderField " & SortType, DataViewRowState.OriginalRows)
        End If

        cbo.DisplayMember = "DDD"
        cbo.ValueMember = "ID"
        ' ToTable builds a new table in the view's order, and a copy of that table is bound.
        cbo.DataSource = dvSql.ToTable().Copy()

    End Sub
    ''' <summary>
    ''' Sets SelectedIndex to -1 on each combo given, so none of them has a selection.
    ''' </summary>
    Public Sub ucboClearIndex(ByVal ParamArray cbox() As Windows.Forms.ComboBox)

        For Each xcbo As Windows.Forms.ComboBox In cbox
            xcbo.SelectedIndex = -1
        Next

    End Sub

    ''' <summary>
    ''' On each combo, selects the All marker added by isAddAll through its value, -9999.
    ''' </summary>
    Public Sub ucboAll(ByVal ParamArray cbox() As Windows.Forms.ComboBox)
        For Each xcbo As Windows.Forms.ComboBox In cbox
            xcbo.SelectedValue = -9999L
        Next
    End Sub

    ''' <summary>
    ''' obj is late bound, so any object with a SelectedIndex property works. keycode is compared
    ''' with the value of Keys.Delete.
    ''' </summary>
    Public Sub clearcombo(ByVal obj As Object, ByVal keycode As Long)
        ' CLEAR COMBO BOX WHEN DELETE KEY IS PRESSED
        If keycode = Keys.Delete Then
            obj.SelectedIndex = -1
        End If
    End Sub

End Module
End Namespace
