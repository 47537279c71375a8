''' <summary>
''' The checks the three validators share, one error code per rule:
''' V101 line without item number, V102 item not in MYOB and item cards may not be added,
''' V103 item line without location while locations are used, V104 line without account,
''' V105 account not in MYOB, V106 cost account not in MYOB, V107 inventory account not in MYOB,
''' V108 job not in MYOB, V109 document or card without card id, V110 customer card not in MYOB,
''' V111 supplier card not in MYOB.
''' </summary>
Friend Module ValidationRules

    ''' <summary>The name an entry shows: the company of the row, or of the document it belongs to.</summary>
    Friend Function RowName(row As DataRow) As String
        Dim source = row
        If row.Table.ParentRelations.Count > 0 Then source = If(row.GetParentRow(row.Table.ParentRelations(0)), row)
        Return If(source.Table.Columns.Contains("CompanyName"), source("CompanyName").ToString(), "")
    End Function

    ''' <summary>A card: its id must be set, and it must exist in MYOB unless cards may be added.</summary>
    Friend Sub CheckCard(row As PSARow, cardId As String, exists As Func(Of String, Boolean), isAdd As Boolean, missingCode As String, kind As String)
        If String.IsNullOrEmpty(cardId) Then
            row.AddError("V109", RowName(row), String.Format("No {0} card id.", kind))
        ElseIf Not isAdd AndAlso Not exists(cardId) Then
            row.AddError(missingCode, RowName(row), String.Format("{0} card '{1}' does not exist in MYOB and may not be added.", kind, cardId))
        End If
    End Sub

    ''' <summary>An account number given on the row must exist in MYOB; required makes an empty one an error too.</summary>
    Friend Sub CheckAccount(row As PSARow, number As String, repository As IRepository, code As String, kind As String, Optional required As Boolean = False)
        If String.IsNullOrEmpty(number) Then
            If required Then row.AddError("V104", RowName(row), String.Format("No {0} account.", kind))
        ElseIf Not repository.ExistsAccount(number) Then
            row.AddError(code, RowName(row), String.Format("{0} account '{1}' does not exist in MYOB.", kind, number))
        End If
    End Sub

    Friend Sub CheckJob(row As PSARow, jobNumber As String, repository As IRepository)
        If Not String.IsNullOrEmpty(jobNumber) AndAlso Not repository.ExistsJob(jobNumber) Then
            row.AddError("V108", RowName(row), String.Format("Job '{0}' does not exist in MYOB.", jobNumber))
        End If
    End Sub

    ''' <summary>
    ''' An item line: the item (by the first 30 characters of its number, the key the export uses)
    ''' must exist in MYOB or be allowed to be added, in which case its number goes to newItems;
    ''' the accounts given for the item card must exist. incomeKind names AccountNumber's use.
    ''' </summary>
    Friend Sub CheckItemLine(row As PSAItemDetailRow, repository As IRepository, isAdd As Boolean, newItems As List(Of String), incomeKind As String)
        Dim number = If(row.ItemNumber, "")
        number = number.Substring(0, Math.Min(number.Length, 30)).Trim()
        If number = "" Then
            row.AddError("V101", RowName(row), "The item line has no item number.")
        ElseIf Not repository.ExistsItem(number) Then
            If Not isAdd Then
                row.AddError("V102", RowName(row), String.Format("Item '{0}' does not exist in MYOB and may not be added.", number))
            ElseIf newItems IsNot Nothing AndAlso Not newItems.Contains(number) Then
                newItems.Add(number)
            End If
        End If
        CheckAccount(row, row.AccountNumber, repository, "V105", incomeKind)
        CheckAccount(row, row.CostAccountNumber, repository, "V106", "Cost")
        CheckAccount(row, row.InventoryAccountNumber, repository, "V107", "Inventory")
    End Sub
End Module
