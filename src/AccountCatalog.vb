Imports System.Collections.Specialized

''' <summary>
''' Reads and writes the accounts kept in My.Settings.MyList, one entry "Id|Username" each.
''' </summary>
Public Module AccountCatalog

    Private Const Separator As Char = "|"c

    ''' <summary>
    ''' An entry in the older form, a bare user name, gets a new Id and sets migrated, so the
    ''' caller saves the list once.
    ''' </summary>
    Public Function LoadAccountsFromSettings(list As StringCollection, ByRef migrated As Boolean) As List(Of AccountItem)
        Dim accounts As New List(Of AccountItem)
        If list Is Nothing Then Return accounts

        For Each entry In list
            If String.IsNullOrWhiteSpace(entry) Then Continue For
            Dim cut = entry.IndexOf(Separator)
            Dim id As Guid
            If cut > 0 AndAlso Guid.TryParse(entry.Substring(0, cut), id) Then
                accounts.Add(New AccountItem With {.Id = id.ToString("D"), .Username = entry.Substring(cut + 1)})
            Else
                accounts.Add(New AccountItem With {.Id = Guid.NewGuid().ToString("D"), .Username = entry})
                migrated = True
            End If
        Next
        Return accounts
    End Function

    Public Sub SaveAccountsToSettings(list As StringCollection, accounts As IEnumerable(Of AccountItem))
        list.Clear()
        For Each account In accounts
            list.Add(account.Id & Separator & account.Username)
        Next
    End Sub

End Module
