' Holds the single shared SQLite connection that the table classes use and prepares the database
' file. Initialize must run first: it creates the folder and file when absent, opens the
' connection and either builds the tables for a new file or checks the existing product table;
' until then Connection returns Nothing. GetFieldList and AddField let schema checks read a
' table's columns and append missing ones.
Imports System.Data.SQLite
Imports System.IO

Public Class Database

  Private Const DATABASE_PATH = "\Application\Valtatia\VelvoTix Price Check\database.sqlite"

  Private Shared m_scConnection As SQLiteConnection

  Public Shared ReadOnly Property Connection As SQLiteConnection
    Get
      Return m_scConnection
    End Get
  End Property

  Public Shared Sub Initialize()

    ' Check that our target directory exists
    If Not Directory.Exists(Path.GetDirectoryName(DATABASE_PATH)) Then
      Directory.CreateDirectory(Path.GetDirectoryName(DATABASE_PATH))
    End If

    If Not System.IO.File.Exists(DATABASE_PATH) Then

      ' Create database file
      SQLiteConnection.CreateFile(DATABASE_PATH)

      ' Open connection
      m_scConnection = New SQLiteConnection(String.Format("Data Source={0}", DATABASE_PATH))
      m_scConnection.Open()

      ' Create tables
      DbBarcode.CreateTable()
      DbProduct.CreateTable()

    Else

      ' Open connection
      m_scConnection = New SQLiteConnection(String.Format("Data Source={0}", DATABASE_PATH))
      m_scConnection.Open()

      ' Check tables
      DbProduct.CheckTable()

    End If

  End Sub

  Public Shared Function GetFieldList(strTableName As String) As List(Of String)

    Dim lstFields = New List(Of String)
    Dim strSQL As String

    strSQL = "PRAGMA table_info([" + strTableName + "])"

    Using scCommand = New SQLiteCommand(strSQL, m_scConnection)
      Using sdrQuery = scCommand.ExecuteReader
        Try
          Do While sdrQuery.Read()
            lstFields.Add(CType(sdrQuery(1), String).ToLower)
          Loop
        Finally
          sdrQuery.Close()
        End Try
      End Using
    End Using

    Return lstFields

  End Function

  Public Shared Sub AddField(strTable As String, strColumnDef As String)

    Dim strSQL As String

    strSQL = "ALTER TABLE [" + strTable + "] ADD COLUMN " + strColumnDef

    Using scCommand = New SQLiteCommand(strSQL, m_scConnection)
      scCommand.ExecuteNonQuery()
    End Using

  End Sub

End Class
