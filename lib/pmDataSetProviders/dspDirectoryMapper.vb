Imports System.IO

Namespace pmDataSetProviders

 ''' <summary>
 ''' Every folder the library names. Base is the folder of the running program; the others sit under one
 ''' data folder, which the environment variable RENTEVIK_DATA names (default: data under Base), and are
 ''' created on first use.
 ''' </summary>
 Public Class dspDirectoryMapper

  Private Shared mInstance As dspDirectoryMapper

  Public Shared Function Instance() As dspDirectoryMapper
   If mInstance Is Nothing Then mInstance = New dspDirectoryMapper
   Return mInstance
  End Function

  Public ReadOnly Property Base As String
   Get
    Return AppContext.BaseDirectory
   End Get
  End Property

  Public ReadOnly Property DataDir As String
   Get
    Dim lsDir As String = Environment.GetEnvironmentVariable("RENTEVIK_DATA")
    If String.IsNullOrEmpty(lsDir) Then lsDir = Path.Combine(Base, "data")
    Return Folder(Path.GetFullPath(lsDir))
   End Get
  End Property

  Public ReadOnly Property DatabaseFileDir As String
   Get
    Return Folder(Path.Combine(DataDir, "Database"))
   End Get
  End Property

  Public ReadOnly Property DatabaseResultsPDataDir As String
   Get
    Return Folder(Path.Combine(DataDir, "Results"))
   End Get
  End Property

  Public ReadOnly Property TempDir As String
   Get
    Return Folder(Path.Combine(DataDir, "Temp"))
   End Get
  End Property

  Public ReadOnly Property TSWarehouseDataDir As String
   Get
    Return Folder(Path.Combine(DataDir, "Warehouse"))
   End Get
  End Property

  Public ReadOnly Property ComponentDir As String
   Get
    Return Folder(Path.Combine(DataDir, "Components"))
   End Get
  End Property

  Public ReadOnly Property LogDir As String
   Get
    Return Folder(Path.Combine(DataDir, "Logs"))
   End Get
  End Property

  Private Shared Function Folder(dir As String) As String
   Directory.CreateDirectory(dir)
   Return dir
  End Function

 End Class

End Namespace
