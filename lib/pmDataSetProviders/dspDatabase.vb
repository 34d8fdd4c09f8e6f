Imports System.IO
Imports System.Data
Imports System.Globalization
Imports Microsoft.Data.Sqlite

Namespace pmDataSetProviders

 ''' <summary>
 ''' The one SQLite file the data set providers read and write. Values always go in as parameters
 ''' (@p0, @p1, ...); dates are kept as invariant text.
 ''' </summary>
 Public NotInheritable Class dspDatabase

  ''' <summary>
  ''' Command formats every Date argument with this pattern and ToDate parses it back under the
  ''' invariant culture, so stored dates keep whole seconds and lose any fraction of a second.
  ''' </summary>
  Private Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"
  Private Shared mFilePath As String

  Public Shared Property FilePath As String
   Get
    ' Until something sets FilePath, the first read asks the directory mapper for the database
    ' folder, which it creates, and caches the combined path; setting Nothing or an empty string
    ' makes the next read resolve it again.
    If String.IsNullOrEmpty(mFilePath) Then mFilePath = Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, "rentevik.db")
    Return mFilePath
   End Get
   Set(value As String)
    mFilePath = value
   End Set
  End Property

  ''' <summary>An open connection; the schema is applied when the file is new.</summary>
  Public Shared Function Open() As SqliteConnection
   ' Existence must be checked before Open, because opening the connection creates the file, after
   ' which it would no longer look new.
   Dim lbNew As Boolean = Not File.Exists(FilePath)
   Dim loConn As New SqliteConnection("Data Source=" & FilePath)
   loConn.Open()
   If lbNew Then
    ' The embedded schema script runs on the fresh connection before it is returned, so the first
    ' caller already sees the tables.
    Using loStream As Stream = GetType(dspDatabase).Assembly.GetManifestResourceStream("pmDataSetProviders.schema.sql")
     Using loReader As New StreamReader(loStream)
      Run(loConn, loReader.ReadToEnd(), Nothing)
     End Using
    End Using
   End If
   Return loConn
  End Function

  Public Shared Sub RunScript(sql As String)
   Using loConn As SqliteConnection = Open()
    Run(loConn, sql, Nothing)
   End Using
  End Sub

  ''' <summary>
  ''' Each public call opens its own connection and closes it on return, so no connection or
  ''' transaction spans two calls.
  ''' </summary>
  Public Shared Function Execute(sql As String, ParamArray args As Object()) As Integer
   Using loConn As SqliteConnection = Open()
    Return Run(loConn, sql, args)
   End Using
  End Function

  Public Shared Function Insert(sql As String, ParamArray args As Object()) As Integer
   Using loConn As SqliteConnection = Open()
    Run(loConn, sql, args)
    ' last_insert_rowid is per connection, so it is read on the same connection the insert ran on;
    ' CInt narrows the 64-bit row id to Integer.
    Using loCmd As SqliteCommand = Command(loConn, "SELECT last_insert_rowid()", Nothing)
     Return CInt(loCmd.ExecuteScalar())
    End Using
   End Using
  End Function

  Public Shared Function Scalar(sql As String, ParamArray args As Object()) As Object
   Using loConn As SqliteConnection = Open()
    Using loCmd As SqliteCommand = Command(loConn, sql, args)
     Dim loValue As Object = loCmd.ExecuteScalar()
     ' A NULL result comes back as Nothing rather than DBNull, so a caller's CLng or CDbl of it
     ' reads 0 instead of failing.
     If loValue Is DBNull.Value Then Return Nothing
     Return loValue
    End Using
   End Using
  End Function

  Public Shared Function Query(sql As String, ParamArray args As Object()) As DataTable
   Dim loTable As New DataTable
   Using loConn As SqliteConnection = Open()
    Using loCmd As SqliteCommand = Command(loConn, sql, args)
     Using loReader As SqliteDataReader = loCmd.ExecuteReader()
      For i As Integer = 0 To loReader.FieldCount - 1
       ' Columns are typed Object, so each cell keeps the provider's own type; dates come back as
       ' text and need ToDate.
       loTable.Columns.Add(loReader.GetName(i), GetType(Object))
      Next
      Dim laValues(loReader.FieldCount - 1) As Object
      While loReader.Read()
       ' Rows.Add copies the values into the new row, so one buffer serves every row.
       loReader.GetValues(laValues)
       loTable.Rows.Add(laValues)
      End While
     End Using
    End Using
   End Using
   Return loTable
  End Function

  Public Shared Function ToDate(value As Object) As Date
   If TypeOf value Is Date Then Return CDate(value)
   Return DateTime.Parse(CStr(value), CultureInfo.InvariantCulture)
  End Function

  Private Shared Function Run(conn As SqliteConnection, sql As String, args As Object()) As Integer
   Using loCmd As SqliteCommand = Command(conn, sql, args)
    Return loCmd.ExecuteNonQuery()
   End Using
  End Function

  Private Shared Function Command(conn As SqliteConnection, sql As String, args As Object()) As SqliteCommand
   Dim loCmd As SqliteCommand = conn.CreateCommand()
   loCmd.CommandText = sql
   If args IsNot Nothing Then
    For i As Integer = 0 To args.Length - 1
     Dim loValue As Object = args(i)
     ' Nothing and NaN both bind as SQL NULL, so a missing number is stored as NULL rather than as
     ' NaN.
     If loValue Is Nothing OrElse (TypeOf loValue Is Double AndAlso Double.IsNaN(CDbl(loValue))) Then
      loValue = DBNull.Value
     ElseIf TypeOf loValue Is Date Then
      ' Dates become fixed-width text, which sorts and compares as strings in the same order as
      ' the dates, so range conditions such as rate_date >= @p1 work.
      loValue = CDate(loValue).ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
     ElseIf TypeOf loValue Is Boolean Then
      loValue = If(CBool(loValue), 1, 0)
     End If
     ' Names follow argument position, args(0) binding @p0 and args(1) binding @p1, so the SQL
     ' must use these names in that order.
     loCmd.Parameters.AddWithValue("@p" & i, loValue)
    Next
   End If
   Return loCmd
  End Function

 End Class

End Namespace
