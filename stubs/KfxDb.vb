' Stand-in for the capture system's database API (assembly Kofax.KfxDb), which this machine lacks.
' It holds only the members that the program calls and passes their SQL, as written, to SQLite
' through Mono.Data.Sqlite. It reads the capture system's registry key as the program does, and it
' checks no password.
Imports Mono.Data.Sqlite

Namespace Kofax.IKfxDb

    Public Interface IKfxConnection
        Sub Open()
        Sub Close()
        Function IsOpen() As Boolean
        Function GetDataReader(ByVal sSQL As String) As IKfxDataReader
    End Interface

    ''' <summary>
    ''' A reader stands on its first row when it is made. IsEOF stays true after the last row and
    ''' after CloseReader.
    ''' </summary>
    Public Interface IKfxDataReader
        Function GetFieldValue(ByVal iIndex As Integer) As Object
        Function IsEOF() As Boolean
        Sub MoveNextRow()
        Sub CloseReader()
    End Interface

End Namespace

Namespace Kofax.KfxDb

    Friend Module KfxRegistry
        ''' <summary>
        ''' Reads one value of the capture system's LocalMachine key, or Nothing when it is unset.
        ''' </summary>
        Friend Function GetValue(ByVal sName As String) As Object
            Using objRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Kofax Image Products\Ascent Capture\3.0", False)
                Return objRegKey.GetValue(sName)
            End Using
        End Function

        ''' <summary>
        ''' Reads one DWORD of the key; an unset one reads as 0.
        ''' </summary>
        Friend Function GetDWord(ByVal sName As String) As Integer
            Return CInt(If(GetValue(sName), 0))
        End Function
    End Module

    Public Class KfxWorkspace
        Public Property Password As String

        ''' <summary>
        ''' The batch catalog, ACSystem.db in the ServerPath folder. It is returned unopened.
        ''' </summary>
        Public Function GetACSystemConnection() As IKfxDb.IKfxConnection
            Return New KfxConnection(Path.Combine(CStr(GetValue("ServerPath")), "ACSystem.db"))
        End Function

        ''' <summary>
        ''' One batch's database file under file storage. It is returned unopened.
        ''' </summary>
        Public Function GetBatchConnection(ByVal sFileName As String) As IKfxDb.IKfxConnection
            Return New KfxConnection(sFileName)
        End Function
    End Class

    ''' <summary>
    ''' The DWORDs BatchStorageOption (0 for file storage, else SQL storage), IsDBMSOracle and
    ''' IsDBMSIbmDb2.
    ''' </summary>
    Public Class KfxConfig
        Public Property Password As String

        Public ReadOnly Property BatchStorageOption As Integer
            Get
                Return GetDWord("BatchStorageOption")
            End Get
        End Property

        Public ReadOnly Property IsDBMSOracle As Boolean
            Get
                Return GetDWord("IsDBMSOracle") <> 0
            End Get
        End Property

        Public ReadOnly Property IsDBMSIbmDb2 As Boolean
            Get
                Return GetDWord("IsDBMSIbmDb2") <> 0
            End Get
        End Property
    End Class

    Friend Class KfxConnection
        Implements IKfxDb.IKfxConnection

        Private ReadOnly m_Connection As SqliteConnection

        Public Sub New(ByVal sFileName As String)
            m_Connection = New SqliteConnection("Data Source=" & sFileName & ";FailIfMissing=True")
        End Sub

        Public Sub Open() Implements IKfxDb.IKfxConnection.Open
            m_Connection.Open()
        End Sub

        Public Sub Close() Implements IKfxDb.IKfxConnection.Close
            m_Connection.Close()
        End Sub

        Public Function IsOpen() As Boolean Implements IKfxDb.IKfxConnection.IsOpen
            Return m_Connection.State = Data.ConnectionState.Open
        End Function

        Public Function GetDataReader(ByVal sSQL As String) As IKfxDb.IKfxDataReader Implements IKfxDb.IKfxConnection.GetDataReader
            If Not IsOpen() Then Throw New InvalidOperationException("The connection is not open.")
            Using oCommand As New SqliteCommand(sSQL, m_Connection)
                Return New KfxDataReader(oCommand.ExecuteReader())
            End Using
        End Function
    End Class

    Friend Class KfxDataReader
        Implements IKfxDb.IKfxDataReader

        Private ReadOnly m_Reader As SqliteDataReader
        Private m_EOF As Boolean

        Public Sub New(ByVal oReader As SqliteDataReader)
            m_Reader = oReader
            m_EOF = Not m_Reader.Read()
        End Sub

        ''' <summary>
        ''' A NULL comes back as Nothing.
        ''' </summary>
        Public Function GetFieldValue(ByVal iIndex As Integer) As Object Implements IKfxDb.IKfxDataReader.GetFieldValue
            If m_Reader.IsDBNull(iIndex) Then Return Nothing
            Return m_Reader.GetValue(iIndex)
        End Function

        Public Function IsEOF() As Boolean Implements IKfxDb.IKfxDataReader.IsEOF
            Return m_EOF
        End Function

        Public Sub MoveNextRow() Implements IKfxDb.IKfxDataReader.MoveNextRow
            If Not m_EOF Then m_EOF = Not m_Reader.Read()
        End Sub

        Public Sub CloseReader() Implements IKfxDb.IKfxDataReader.CloseReader
            m_Reader.Close()
            m_EOF = True
        End Sub
    End Class

End Namespace
