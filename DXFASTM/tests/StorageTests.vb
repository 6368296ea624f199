Imports DXF_ASTM

''' <summary>
''' The structured storage calls that reading and saving a piece rest on (modStorage), on a piece
''' made by importing tests/data/pieces.dxf.
''' </summary>
Public Class StorageTests

    <Fact>
    Public Sub QuietReadOfAMissingFileAndAWriteOfNothingKeepTheStoredStream()
        Dim folder As String = NewWorkFolder()
        Assert.Empty(RunDxfAstm("Yes", ImportTests.ImportCommand(folder, Path.Combine(folder, "pieces.dxf"))).Messages)
        Dim piece As String = Path.Combine(folder, "100.pzo")

        Using watcher As New MessageBoxWatcher
            ' ErrNotFound False: no message, and no buffer.
            Assert.Null(GetStreamBuffer(Path.Combine(folder, "absent.pzo"), "DATA", "", "text blocks", False))
            Assert.Empty(watcher.Messages)

            Dim nodes As Byte() = GetStreamBuffer(piece, "DATA", "", "nodes")
            Assert.False(PutStreamBuffer(piece, "DATA", "", "nodes", Nothing))
            Assert.Single(watcher.Messages)
            Assert.Equal(nodes, GetStreamBuffer(piece, "DATA", "", "nodes"))
        End Using
    End Sub
End Class
