' Keeps an in-memory list of product rows from the SQLite Products table and writes local edits
' back to it. The list loads on first access to TableData. Property setters mark a record dirty
' and raise a change event. Apply later sends removals, inserts and updates, including a key
' rename, in one transaction, and only then clears the change state. ImportRecords bulk-inserts
' rows and appends them to the list, and FromStream builds a record from a binary stream whose
' optional fields are chosen by a flag byte. Promo end dates are stored as whole seconds since
' 1970-01-01 in an integer column.
Imports System.Data.SQLite
Imports System.IO

Public Class DbProduct
    Inherits Table

#Region "Fields"

    ''' <summary>
    ''' Loads from the database on first read, so every shared method that goes through this
    ''' property works on the full table without a separate load step. After Truncate the cache is
    ''' an empty list rather than Nothing, so no reload happens.
    ''' </summary>
    Public Shared ReadOnly Property TableData As RecordBindingList(Of DbProduct)
        Get
            If ms_rblTableData Is Nothing Then LoadRecords()
            Return ms_rblTableData
        End Get
    End Property
    ''' <summary>
    ''' Nothing means the table has not been loaded yet. Apply relies on this to skip saving, and
    ''' LoadRecords replaces the whole list.
    ''' </summary>
    Private Shared ms_rblTableData As RecordBindingList(Of DbProduct)


    Public Property ProductCode As String
        Get
            Return m_strProductCode
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so assigning
            ' Nothing over an empty code neither marks the record dirty nor raises an event.
            If m_strProductCode <> value Then    ' if values changed
                ' Only the first change since the last save is remembered. For example, A1 to B2
                ' to C3 keeps A1, so Apply renames row A1 straight to C3. New records skip this
                ' because they have no stored row yet.
                If Not NewRecord AndAlso m_strStoredProductCode Is Nothing Then m_strStoredProductCode = m_strProductCode
                m_strProductCode = value

                MarkDirty() ' mark this record changed
                OnChange("ProductCode") ' call field change event
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty string, not Nothing, so the ToLower and Equals calls in Search and
    ''' GetRecord have a value to work on for fresh records.
    ''' </summary>
    Private m_strProductCode As String = String.Empty
    ''' <summary>
    ''' The key of the stored row while an edit of ProductCode is not saved yet, else Nothing: Apply
    ''' finds that row by it.
    ''' </summary>
    Private m_strStoredProductCode As String

    Public Property Description As String
        Get
            Return m_strDescription
        End Get
        Set(value As String)
            ' Same change test as ProductCode. An unchanged value raises no event and leaves the
            ' dirty flag alone.
            If m_strDescription <> value Then
                m_strDescription = value

                MarkDirty()
                OnChange("Description")
            End If
        End Set
    End Property
    Private m_strDescription As String = String.Empty

    Public Property StandardPrice As Decimal
        Get
            Return m_decStandardPrice
        End Get
        Set(value As Decimal)
            ' Decimal comparison is numeric, so setting 5.00 over 5.0 counts as no change.
            If m_decStandardPrice <> value Then
                m_decStandardPrice = value

                MarkDirty()
                OnChange("StandardPrice")
            End If
        End Set
    End Property
    Private m_decStandardPrice As Decimal = 0.0

    Public Property Condition As String
        Get
            Return m_strCondition
        End Get
        Set(value As String)
            If m_strCondition <> value Then
                m_strCondition = value

                MarkDirty()
                OnChange("Condition")
            End If
        End Set
    End Property
    Private m_strCondition As String = String.Empty

    Public Property PriceFlag As String
        Get
            Return m_strPriceFlag
        End Get
        Set(value As String)
            If m_strPriceFlag <> value Then
                m_strPriceFlag = value

                MarkDirty()
                OnChange("PriceFlag")
            End If
        End Set
    End Property
    Private m_strPriceFlag As String = String.Empty

    Public Property CurrentPrice As Decimal?
        Get
            Return m_decCurrentPrice
        End Get
        Set(value As Decimal?)
            ' Nullable Equals treats two Nothing values as equal and compares decimals
            ' numerically, so only a real change in value or in presence marks the record dirty.
            If Not m_decCurrentPrice.Equals(value) Then
                m_decCurrentPrice = value

                MarkDirty()
                OnChange("CurrentPrice")
            End If
        End Set
    End Property
    Private m_decCurrentPrice As Decimal? = Nothing

    Public Property PromoEndDate As Date?
        Get
            Return m_dtPromoEndDate
        End Get
        Set(value As Date?)
            ' Same rule as CurrentPrice: Nothing to Nothing, or the same date and time, is not a
            ' change.
            If Not m_dtPromoEndDate.Equals(value) Then
                m_dtPromoEndDate = value

                MarkDirty()
                OnChange("PromoEndDate")
            End If
        End Set
    End Property
    Private m_dtPromoEndDate As Date? = Nothing

    Public Property InfoFlags As String
        Get
            Return m_strInfoFlags
        End Get
        Set(value As String)
            If m_strInfoFlags <> value Then
                m_strInfoFlags = value

                MarkDirty()
                OnChange("InfoFlags")
            End If
        End Set
    End Property
    Private m_strInfoFlags As String = String.Empty

#End Region ' Fields


#Region "Database Operations"

    ''' <summary>
    ''' Linear scan of the loaded list using case-sensitive ordinal equality. It returns the first
    ''' match, or Nothing when no product has that code. Calling it triggers the initial load.
    ''' </summary>
    Public Shared Function GetRecord(strProductCode As String) As DbProduct
        For Each product In TableData
            If product.ProductCode.Equals(strProductCode) Then
                Return product
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Case-insensitive substring match on Description, in list order. A negative limit means no
    ''' limit. An empty term matches every product. For example, with a limit of 2 and three
    ''' matches, only the first two are returned.
    ''' </summary>
    Public Shared Function Search(strSearchTerm As String, intLimit As Integer) As RecordBindingList(Of DbProduct)
        Dim rblResults As New RecordBindingList(Of DbProduct)
        ' Both sides are lowercased so the match ignores case.
        strSearchTerm = strSearchTerm.ToLower

        For Each product In TableData
            If product.Description.ToLower.Contains(strSearchTerm) Then
                ' The limit is checked before adding, so the loop stops once the count has reached
                ' intLimit, and a limit of zero returns none.
                If intLimit >= 0 AndAlso rblResults.Count >= intLimit Then
                    Exit For
                End If

                rblResults.Add(product)
            End If
        Next

        Return rblResults
    End Function


    ''' <summary>
    ''' IF NOT EXISTS leaves an existing table untouched, so an older table keeps its original
    ''' columns until CheckTable adds the missing ones. PromoEndDate is an integer column holding
    ''' seconds since 1970-01-01.
    ''' </summary>
    Public Shared Sub CreateTable()
        Dim strCommand As String = "CREATE TABLE IF NOT EXISTS [Products] (" &
            "[ProductCode] VARCHAR(6) PRIMARY KEY," &
            " [Description] NVARCHAR(30) NOT NULL," &
            " [Price] DECIMAL(6,2) NOT NULL," &
            " [Condition] VARCHAR(1) NOT NULL," &
            " [PriceFlag] VARCHAR(1) NOT NULL," &
            " [CurrentPrice] DECIMAL(6,2) NULL," &
            " [PromoEndDate] INTEGER NULL," &
            " [InfoFlags] VARCHAR(20) NULL)"
        Using sqlCommand As New SQLiteCommand(strCommand, Database.Connection)
            sqlCommand.ExecuteNonQuery()
        End Using

    End Sub

    Public Shared Sub CheckTable()
        ' The names are matched in lowercase below because List.Contains is case-sensitive.
        Dim lstFields As List(Of String) = Database.GetFieldList("Products")

        ' Each missing column is added as nullable, so existing rows get NULL there, and
        ' LoadRecords maps that to Nothing or an empty string.
        If Not lstFields.Contains("currentprice") Then Database.AddField("Products", "[CurrentPrice] DECIMAL(6,2) NULL")
        If Not lstFields.Contains("promoenddate") Then Database.AddField("Products", "[PromoEndDate] INTEGER NULL")
        If Not lstFields.Contains("infoflags") Then Database.AddField("Products", "[InfoFlags] VARCHAR(20) NULL")
    End Sub


    ' import an entire record set
    Public Shared Sub ImportRecords(lstRecords As List(Of DbProduct))
        ' All inserts share one transaction, so a failing row, such as a duplicate ProductCode on
        ' the primary key, leaves none of them committed.
        ' Loading first keeps a later first access from loading the new rows and then adding them
        ' again.
        If ms_rblTableData Is Nothing Then LoadRecords()
        Using sqlTransaction As SQLiteTransaction = Database.Connection.BeginTransaction
            ' The command and its parameters are built once and reused for every row; only the
            ' values change per record.
            Using sqlCommand As New SQLiteCommand("INSERT INTO [Products] ([ProductCode], [Description], [Price], [Condition], [PriceFlag], [CurrentPrice], [PromoEndDate], [InfoFlags]) VALUES (@ProductCode, @Description, @Price, @Condition, @PriceFlag, @CurrentPrice, @PromoEndDate, @InfoFlags)", Database.Connection, sqlTransaction)
                sqlCommand.Parameters.Add("@ProductCode", DbType.String, 6)
                sqlCommand.Parameters.Add("@Description", DbType.String, 30)
                sqlCommand.Parameters.Add("@Price", DbType.Decimal)
                sqlCommand.Parameters.Add("@Condition", DbType.String, 1)
                sqlCommand.Parameters.Add("@PriceFlag", DbType.String, 1)
                sqlCommand.Parameters.Add("@CurrentPrice", DbType.Decimal)
                sqlCommand.Parameters.Add("@PromoEndDate", DbType.Int64)
                sqlCommand.Parameters.Add("@InfoFlags", DbType.String, 20)

                For Each Product In lstRecords
                    sqlCommand.Parameters("@ProductCode").Value = Product.ProductCode
                    sqlCommand.Parameters("@Description").Value = Product.Description
                    sqlCommand.Parameters("@Price").Value = Product.StandardPrice
                    sqlCommand.Parameters("@Condition").Value = Product.Condition
                    sqlCommand.Parameters("@PriceFlag").Value = Product.PriceFlag
                    If Product.CurrentPrice IsNot Nothing Then
                        sqlCommand.Parameters("@CurrentPrice").Value = Product.CurrentPrice.Value
                    Else
                        sqlCommand.Parameters("@CurrentPrice").Value = DBNull.Value
                    End If
                    If Product.PromoEndDate IsNot Nothing Then
                        ' The date becomes seconds since 1970-01-01 by plain subtraction, with no
                        ' time-zone conversion. For example, 1970-01-02 gives 86400. LoadRecords
                        ' reverses this.
                        sqlCommand.Parameters("@PromoEndDate").Value = (Product.PromoEndDate.Value - New Date(1970, 1, 1)).TotalSeconds
                    Else
                        sqlCommand.Parameters("@PromoEndDate").Value = DBNull.Value
                    End If
                    ' A Nothing InfoFlags is stored as an empty string, so imported rows never get
                    ' NULL in that column.
                    sqlCommand.Parameters("@InfoFlags").Value = If(Product.InfoFlags Is Nothing, String.Empty, Product.InfoFlags)

                    sqlCommand.ExecuteNonQuery()
                    ' Marks the record clean so a later Apply does not insert or update it again.
                    Product.AcceptChanges()
                Next
            End Using
            sqlTransaction.Commit()
        End Using

        'add to recordset
        For Each Product In lstRecords
            ' Records are appended only after the commit, so an exception during the inserts
            ' leaves the loaded list unchanged.
            TableData.Add(Product)
        Next
    End Sub


    ' save locally modififed records back to database
    Public Shared Sub Apply()
        ' only send records if the table has been loaded
        If ms_rblTableData Is Nothing Then Exit Sub
        Dim delProduct As DbProduct

        ' wrap this in a transaction; if something fails we don't want to partially save our work
        Using sqlTransaction As SQLiteTransaction = Database.Connection.BeginTransaction
            ' delete removed records from table
            If ms_rblTableData.RemovedItems.Count > 0 Then
                ' Every removal shares one command, whose key parameter is reset for each record.
                Using sqlCommand As New SQLiteCommand("DELETE FROM [Products] WHERE [ProductCode] = @ProductCode", Database.Connection, sqlTransaction)
                    sqlCommand.Parameters.Add("@ProductCode", DbType.String, 50)

                    For Each delProduct In ms_rblTableData.RemovedItems
                        ' The two-argument If returns the stored key when the record was renamed
                        ' but not yet saved, because the database row still carries its old code.
                        sqlCommand.Parameters("@ProductCode").Value = If(delProduct.m_strStoredProductCode, delProduct.ProductCode)
                        sqlCommand.ExecuteNonQuery()
                    Next
                End Using
            End If

            ' create an empty command
            Using sqlInsertCommand As New SQLiteCommand("INSERT INTO [Products] ([ProductCode], [Description], [Price], [Condition], [PriceFlag], [CurrentPrice], [PromoEndDate], [InfoFlags]) VALUES (@ProductCode, @Description, @Price, @Condition, @PriceFlag, @CurrentPrice, @PromoEndDate, @InfoFlags)", Database.Connection, sqlTransaction)
                ' add parameters to the command
                sqlInsertCommand.Parameters.Add("@ProductCode", DbType.String, 6)
                sqlInsertCommand.Parameters.Add("@Description", DbType.String, 30)
                sqlInsertCommand.Parameters.Add("@Price", DbType.Decimal)
                sqlInsertCommand.Parameters.Add("@Condition", DbType.String, 1)
                sqlInsertCommand.Parameters.Add("@PriceFlag", DbType.String, 1)
                sqlInsertCommand.Parameters.Add("@CurrentPrice", DbType.Decimal)
                sqlInsertCommand.Parameters.Add("@PromoEndDate", DbType.Int64)
                sqlInsertCommand.Parameters.Add("@InfoFlags", DbType.String, 20)

                ' create another empty command
                Using sqlUpdateCommand As New SQLiteCommand("UPDATE [Products] SET [Description] = @Description, [Price] = @Price, [Condition] = @Condition, [PriceFlag] = @PriceFlag, [CurrentPrice] = @CurrentPrice, [PromoEndDate] = @PromoEndDate, [InfoFlags] = @InfoFlags WHERE [ProductCode] = @ProductCode", Database.Connection, sqlTransaction)
                    ' add parameters to the command
                    sqlUpdateCommand.Parameters.Add("@ProductCode", DbType.String, 6)
                    sqlUpdateCommand.Parameters.Add("@Description", DbType.String, 30)
                    sqlUpdateCommand.Parameters.Add("@Price", DbType.Decimal)
                    sqlUpdateCommand.Parameters.Add("@Condition", DbType.String, 1)
                    sqlUpdateCommand.Parameters.Add("@PriceFlag", DbType.String, 1)
                    sqlUpdateCommand.Parameters.Add("@CurrentPrice", DbType.Decimal)
                    sqlUpdateCommand.Parameters.Add("@PromoEndDate", DbType.Int64)
                    sqlUpdateCommand.Parameters.Add("@InfoFlags", DbType.String, 20)

                    ' Records that are neither new nor dirty send nothing. NewRecord is tested
                    ' first, so a new record that has also been edited is inserted, not updated.
                    For Each product In ms_rblTableData
                        If product.NewRecord Then   ' if this is a new record, do an insert
                            sqlInsertCommand.Parameters("@ProductCode").Value = product.ProductCode
                            sqlInsertCommand.Parameters("@Description").Value = product.Description
                            sqlInsertCommand.Parameters("@Price").Value = product.StandardPrice
                            sqlInsertCommand.Parameters("@Condition").Value = product.Condition
                            sqlInsertCommand.Parameters("@PriceFlag").Value = product.PriceFlag
                            If product.CurrentPrice IsNot Nothing Then
                                sqlInsertCommand.Parameters("@CurrentPrice").Value = product.CurrentPrice.Value
                            Else
                                sqlInsertCommand.Parameters("@CurrentPrice").Value = DBNull.Value
                            End If
                            If product.PromoEndDate IsNot Nothing Then
                                sqlInsertCommand.Parameters("@PromoEndDate").Value = (product.PromoEndDate.Value - New Date(1970, 1, 1)).TotalSeconds
                            Else
                                sqlInsertCommand.Parameters("@PromoEndDate").Value = DBNull.Value
                            End If
                            sqlInsertCommand.Parameters("@InfoFlags").Value = If(product.InfoFlags Is Nothing, String.Empty, product.InfoFlags)

                            ' The insert writes the record's current values, and ProductCode is
                            ' the primary key, so a code already in the table makes this throw and
                            ' rolls back the whole Apply.
                            sqlInsertCommand.ExecuteNonQuery()

                        ElseIf product.DirtyRecord Then    ' if this is an existing record that has been modified, do an update
                            ' The rename must run before the update below, because the update
                            ' finds the row by the new ProductCode.
                            If product.m_strStoredProductCode IsNot Nothing Then
                                ' Built per renamed record, unlike the shared insert and update
                                ' commands, as renames are the rare case.
                                Using sqlRenameCommand As New SQLiteCommand("UPDATE [Products] SET [ProductCode] = @ProductCode WHERE [ProductCode] = @StoredProductCode", Database.Connection, sqlTransaction)
                                    sqlRenameCommand.Parameters.AddWithValue("@ProductCode", product.ProductCode)
                                    sqlRenameCommand.Parameters.AddWithValue("@StoredProductCode", product.m_strStoredProductCode)
                                    sqlRenameCommand.ExecuteNonQuery()
                                End Using
                            End If
                            ' After any rename, ProductCode is both the WHERE key and unchanged
                            ' data, so all other columns are overwritten with the in-memory
                            ' values.
                            sqlUpdateCommand.Parameters("@ProductCode").Value = product.ProductCode
                            sqlUpdateCommand.Parameters("@Description").Value = product.Description
                            sqlUpdateCommand.Parameters("@Price").Value = product.StandardPrice
                            sqlUpdateCommand.Parameters("@Condition").Value = product.Condition
                            sqlUpdateCommand.Parameters("@PriceFlag").Value = product.PriceFlag
                            If product.CurrentPrice IsNot Nothing Then
                                sqlUpdateCommand.Parameters("@CurrentPrice").Value = product.CurrentPrice.Value
                            Else
                                sqlUpdateCommand.Parameters("@CurrentPrice").Value = DBNull.Value
                            End If
                            If product.PromoEndDate IsNot Nothing Then
                                sqlUpdateCommand.Parameters("@PromoEndDate").Value = (product.PromoEndDate.Value - New Date(1970, 1, 1)).TotalSeconds
                            Else
                                sqlUpdateCommand.Parameters("@PromoEndDate").Value = DBNull.Value
                            End If
                            sqlUpdateCommand.Parameters("@InfoFlags").Value = If(product.InfoFlags Is Nothing, String.Empty, product.InfoFlags)

                            ' If no row has this code, the update affects nothing and raises no
                            ' error.
                            sqlUpdateCommand.ExecuteNonQuery()
                        End If
                    Next
                End Using
            End Using

            ' confirm our changes
            sqlTransaction.Commit()

            ' Clearing the flags and removals only once they are committed keeps the next Apply
            ' from sending the same rows again, and a rolled-back Apply sends them all again.
            ms_rblTableData.RemovedItems.Clear()
            ' Resetting the stored key ends the pending rename, so the next edit of ProductCode
            ' records the new saved key.
            For Each product In ms_rblTableData
                product.m_strStoredProductCode = Nothing
                product.AcceptChanges() ' accept changes since we've successfully sent them off to the database
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Deletes all rows outside any transaction. The cache is then replaced with an empty list
    ''' instead of Nothing, so it counts as loaded and empty. Any pending removals or unsaved edits
    ''' in the old list are dropped.
    ''' </summary>
    Public Shared Sub Truncate()
        ' delete all records from the tables
        Using sqlCommand As New SQLiteCommand("DELETE FROM [Products]", Database.Connection)
            sqlCommand.ExecuteNonQuery()
        End Using

        ' flag that we need to re-load our tables
        ms_rblTableData = New RecordBindingList(Of DbProduct)
    End Sub

#End Region

#Region "Retrieve Data"

    'Load records from database
    Public Shared Sub LoadRecords()
        ' The list is replaced before reading, so any unsaved edits and RemovedItems of the
        ' previous list are discarded.
        ms_rblTableData = New RecordBindingList(Of DbProduct)
        Dim dbRecord As DbProduct

        Using sqlCommand As New SQLiteCommand("SELECT [ProductCode], [Description], [Price], [Condition], [PriceFlag], [CurrentPrice], [PromoEndDate], [InfoFlags] FROM [Products]", Database.Connection)

            ' Columns are read by position, so the ordinal arguments below must follow the SELECT
            ' list order.
            Using sqlReader As SQLiteDataReader = sqlCommand.ExecuteReader

                ' iterate over every record in the table
                While sqlReader.Read

                    '(re)load all values into class
                    dbRecord = New DbProduct

                    ' Fields are set directly rather than through the properties, so loading
                    ' raises no change events and marks nothing dirty.
                    dbRecord.m_strProductCode = sqlReader.GetString(0)
                    dbRecord.m_strDescription = sqlReader.GetString(1)
                    dbRecord.m_decStandardPrice = sqlReader.GetDecimal(2)
                    dbRecord.m_strCondition = sqlReader.GetString(3)
                    dbRecord.m_strPriceFlag = sqlReader.GetString(4)
                    If sqlReader.IsDBNull(5) Then
                        dbRecord.m_decCurrentPrice = Nothing
                    Else
                        dbRecord.m_decCurrentPrice = sqlReader.GetDecimal(5)
                    End If
                    If sqlReader.IsDBNull(6) Then
                        dbRecord.m_dtPromoEndDate = Nothing
                    Else
                        ' Reverses the save conversion: the stored integer is taken as seconds
                        ' after 1970-01-01. For example, 86400 gives 1970-01-02.
                        dbRecord.m_dtPromoEndDate = New Date(1970, 1, 1) + TimeSpan.FromSeconds(CLng(sqlReader(6)))
                    End If
                    If sqlReader.IsDBNull(7) Then
                        ' This goes through the property setter, unlike the other columns. The
                        ' AcceptChanges call that follows clears any dirty mark it sets.
                        dbRecord.InfoFlags = String.Empty
                    Else
                        dbRecord.InfoFlags = sqlReader.GetString(7)
                    End If
                    ' Marks the freshly read record clean so the next Apply leaves it out.
                    dbRecord.AcceptChanges()

                    'add to recordset
                    ms_rblTableData.Add(dbRecord)
                End While

                'close operation
                sqlReader.Close()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Reads the code, description and standard price in that order, then a flag byte. Each
    ''' optional field follows only when its bit is set: 0x01 Condition, 0x02 PriceFlag, 0x04
    ''' CurrentPrice, 0x08 PromoEndDate, 0x10 InfoFlags. Absent fields keep their defaults. The
    ''' record is not added to TableData.
    ''' </summary>
    Public Shared Function FromStream(sStream As Stream) As DbProduct
        Dim dpProduct As New DbProduct
        Dim bytFlags As Byte

        dpProduct.m_strProductCode = sStream.ReadString
        dpProduct.m_strDescription = sStream.ReadString
        dpProduct.m_decStandardPrice = sStream.ReadDecimal
        ' Stream.ReadByte returns -1 at end of stream, and CByte then raises an OverflowException,
        ' so a truncated stream fails here.
        bytFlags = CByte(sStream.ReadByte)

        ' The flag bits must be tested in this order, because the stream holds the optional fields
        ' one after another with no markers between them.
        If (bytFlags And &H1) <> 0 Then dpProduct.m_strCondition = sStream.ReadChar
        If (bytFlags And &H2) <> 0 Then dpProduct.m_strPriceFlag = sStream.ReadChar
        If (bytFlags And &H4) <> 0 Then dpProduct.m_decCurrentPrice = sStream.ReadDecimal
        If (bytFlags And &H8) <> 0 Then dpProduct.m_dtPromoEndDate = sStream.ReadDateTime
        If (bytFlags And &H10) <> 0 Then dpProduct.m_strInfoFlags = sStream.ReadString

        Return dpProduct
    End Function

#End Region

End Class
