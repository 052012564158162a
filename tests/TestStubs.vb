Imports System.IO

' PublicWork holds one card handle, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts the stand-ins of stubs/ in place for a test: a card file of its own, and netsh on PATH
''' with a state file of its own.
''' </summary>
Friend Module TestStubs
    Public Const ReaderName As String = "WebICC Virtual Reader 0"
    Public ReadOnly Stubs As String = FindStubs()

    Sub New()
        Environment.SetEnvironmentVariable("PATH", Stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Private Function FindStubs() As String
        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Folder, "stubs"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(Folder, "stubs")
    End Function

    ''' <summary>Puts a copy of the sample card into the reader and returns its path.</summary>
    Public Function NewCard() As String
        Dim CardFile As String = Path.GetTempFileName()
        File.Copy(Path.Combine(Stubs, "card.txt"), CardFile, True)
        Environment.SetEnvironmentVariable("WINSCARD_CARD", CardFile)
        Return CardFile
    End Function

    ''' <summary>A new sample card, connected in the reader with its application selected.</summary>
    Public Function ConnectedCard() As ICCCard
        NewCard()
        Dim Card As New ICCCard With {.iCardReaderName = ReaderName}
        Assert.Equal("Y", Card.ConnectCard("Y"))
        Card.SelectAPID()
        Return Card
    End Function

    ''' <summary>Gives netsh an empty state file and returns its path.</summary>
    Public Function NewNetshState() As String
        Dim State As String = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("NETSH_STATE", State)
        Return State
    End Function
End Module
