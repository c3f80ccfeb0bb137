' Maps rows of the Barcodes table, each barcode key paired with a product code, to records kept in
' one shared in-memory list. The list loads lazily on first use of TableData. Edits made through
' the properties mark records dirty, and RecordBindingList remembers removals from the list. Apply
' writes all pending deletes, inserts, renames and updates in one transaction, then marks
' everything clean. ImportRecords bulk-inserts records, such as those built by FromStream, and
' Truncate empties both the table and the list.
Imports System.ComponentModel
Imports System.IO
Imports System.Data.SQLite

Public Class DbBarcode

  Inherits Table

  ''' <summary>
  ''' Nothing until first loaded; LoadRecords and Truncate replace it with a new list, dropping any
  ''' unsaved changes held by the old one.
  ''' </summary>
  Private Shared ms_rblTableData As RecordBindingList(Of DbBarcode)

  Private m_strBarcode As String = String.Empty
  Private m_strProductCode As String = String.Empty
  ''' <summary>
  ''' The key of the stored row while an edit of Barcode is not saved yet, else Nothing: Apply
  ''' finds that row by it.
  ''' </summary>
  Private m_strStoredBarcode As String

  Public Shared ReadOnly Property TableData As RecordBindingList(Of DbBarcode)
    Get
      If ms_rblTableData Is Nothing Then
        LoadRecords()
      End If
      Return ms_rblTableData
    End Get
  End Property

  Public Property Barcode As String
    Get
      Return m_strBarcode
    End Get
    Set(value As String)
      If Not m_strBarcode = value Then
        ' Only the first rename of a stored row records its key, so changing 123 to 456 and then
        ' to 789 keeps 123 as the key Apply uses to find the row; new records have no stored row
        ' to track.
        If Not NewRecord AndAlso m_strStoredBarcode Is Nothing Then m_strStoredBarcode = m_strBarcode
        m_strBarcode = value
        MarkDirty()
        OnChange("Barcode")
      End If
    End Set
  End Property

  Public Property ProductCode As String
    Get
      Return m_strProductCode
    End Get
    Set(value As String)
      If Not m_strProductCode = value Then
        m_strProductCode = value
        MarkDirty()
        OnChange("ProductCode")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Linear, case-sensitive scan that returns the first record whose barcode equals the argument,
  ''' or Nothing; reading TableData loads the list if needed.
  ''' </summary>
  Public Shared Function GetRecord(strBarcode As String) As DbBarcode

    For Each tblBarcode In TableData
      If tblBarcode.Barcode.Equals(strBarcode) Then
        Return tblBarcode
      End If
    Next

    Return Nothing

  End Function

  Public Shared Sub CreateTable()

    Dim strSQL As String

    strSQL = "CREATE TABLE IF NOT EXISTS [Barcodes] ([Barcode] NVARCHAR(30) NOT NULL PRIMARY KEY, [ProductCode] VARCHAR(6) NOT NULL)"

    Using scCommand = New SQLiteCommand(strSQL, Database.Connection)
      scCommand.ExecuteNonQuery()
    End Using

  End Sub

  Public Shared Sub ImportRecords(lstRecords As List(Of DbBarcode))
    ' Loading first keeps a later first access from loading the new rows and then adding them again.
    If ms_rblTableData Is Nothing Then LoadRecords()
    Using scTransaction =  Database.Connection.BeginTransaction
      Using scCommand = New SQLiteCommand("INSERT INTO [Barcodes] ([Barcode], [ProductCode]) VALUES (@Barcode, @ProductCode)", Database.Connection, scTransaction)
        scCommand.Parameters.Add("@Barcode", DbType.String, 30)
        scCommand.Parameters.Add("@ProductCode", DbType.String, 6)
        For Each recData In lstRecords
          scCommand.Parameters("@Barcode").Value = recData.Barcode
          scCommand.Parameters("@ProductCode").Value = recData.ProductCode
          scCommand.ExecuteNonQuery()
          ' Marking each record saved stops a later Apply from inserting it again; a duplicate
          ' barcode breaks the primary key and the exception leaves the transaction uncommitted,
          ' so the batch is not written and nothing reaches TableData.
          recData.AcceptChanges()
        Next
      End Using
      scTransaction.Commit()
    End Using

    For Each recData In lstRecords
      TableData.Add(recData)
    Next

  End Sub

  Public Shared Sub Apply()

    If ms_rblTableData IsNot Nothing Then
      Using scTransaction As SQLiteTransaction = Database.Connection.BeginTransaction
        ' Deletes run first so a barcode that was removed and then added back as a new record can
        ' be inserted without clashing with the old row. A record renamed before removal is found
        ' by its stored key.
        If ms_rblTableData.RemovedItems.Count > 0 Then
          Using scCommand = New SQLiteCommand("DELETE FROM [Barcodes] WHERE [Barcode] = @Barcode", Database.Connection, scTransaction)
            scCommand.Parameters.Add("@Barcode", DbType.String, 30)
            For Each recData In ms_rblTableData.RemovedItems
              scCommand.Parameters("@Barcode").Value = If(recData.m_strStoredBarcode, recData.Barcode)
              scCommand.ExecuteNonQuery()
            Next
          End Using
        End If
        Using scCommandInsert = New SQLiteCommand("INSERT INTO [Barcodes] ([Barcode], [ProductCode]) VALUES (@Barcode, @ProductCode)", Database.Connection, scTransaction)
          scCommandInsert.Parameters.Add("@Barcode", DbType.String, 30)
          scCommandInsert.Parameters.Add("@ProductCode", DbType.String, 6)
          Using scCommandUpdate = New SQLiteCommand("UPDATE [Barcodes] SET [ProductCode] = @ProductCode WHERE [Barcode] = @Barcode", Database.Connection, scTransaction)
            scCommandUpdate.Parameters.Add("@Barcode", DbType.String, 30)
            scCommandUpdate.Parameters.Add("@ProductCode", DbType.String, 6)
            For Each recData In ms_rblTableData
              If recData.NewRecord Then
                scCommandInsert.Parameters("@Barcode").Value = recData.Barcode
                scCommandInsert.Parameters("@ProductCode").Value = recData.ProductCode
                scCommandInsert.ExecuteNonQuery()
              ElseIf recData.DirtyRecord Then
                ' The rename must come before the product-code update, because that update matches
                ' the row by its new barcode.
                If recData.m_strStoredBarcode IsNot Nothing Then
                  Using scCommandRename = New SQLiteCommand("UPDATE [Barcodes] SET [Barcode] = @Barcode WHERE [Barcode] = @StoredBarcode", Database.Connection, scTransaction)
                    scCommandRename.Parameters.AddWithValue("@Barcode", recData.Barcode)
                    scCommandRename.Parameters.AddWithValue("@StoredBarcode", recData.m_strStoredBarcode)
                    scCommandRename.ExecuteNonQuery()
                  End Using
                End If
                scCommandUpdate.Parameters("@Barcode").Value = recData.Barcode
                scCommandUpdate.Parameters("@ProductCode").Value = recData.ProductCode
                scCommandUpdate.ExecuteNonQuery()
              End If
            Next
          End Using
        End Using
        scTransaction.Commit()
        ' Only a committed save clears what it wrote; after a rollback the next Apply sends it all again.
        ms_rblTableData.RemovedItems.Clear()
        For Each recData In ms_rblTableData
          recData.m_strStoredBarcode = Nothing
          recData.AcceptChanges()
        Next
      End Using
    End If

  End Sub

  Public Shared Sub Truncate()

    Using scCommand = New SQLiteCommand("DELETE FROM [Barcodes]", Database.Connection)
      scCommand.ExecuteNonQuery()
    End Using

    ' A fresh list also discards pending removals and edits, so the next Apply has nothing to send
    ' for the cleared rows.
    ms_rblTableData = New RecordBindingList(Of DbBarcode)

  End Sub

  Public Shared Sub LoadRecords()

    Dim recNew As DbBarcode

    ms_rblTableData = New RecordBindingList(Of DbBarcode)

    Using scCommand = New SQLiteCommand("SELECT [Barcode], [ProductCode] FROM [Barcodes]", Database.Connection)
      Using sdrQuery = scCommand.ExecuteReader
        Do While sdrQuery.Read()
          recNew = New DbBarcode
          ' Fields are set directly rather than through the properties so loading does not mark
          ' records dirty; AcceptChanges then clears the new flag so Apply treats them as stored
          ' rows.
          recNew.m_strBarcode = sdrQuery.GetString(0)
          recNew.m_strProductCode = sdrQuery.GetString(1)
          recNew.AcceptChanges()
          ms_rblTableData.Add(recNew)
        Loop
        sdrQuery.Close()
      End Using
    End Using

  End Sub

  Public Shared Function FromStream(sStream As Stream) As DbBarcode

    ' The record stays new, since nothing here calls AcceptChanges; the two strings are read in
    ' barcode, then product code order.
    Dim recBarcode As New DbBarcode

    recBarcode.m_strBarcode = modStreamExtensions.ReadString(sStream)
    recBarcode.m_strProductCode = modStreamExtensions.ReadString(sStream)

    Return recBarcode

  End Function

End Class
