''' <summary>
''' Checks the settings helpers against a fresh INI file. A missing file or section yields the given
''' default, and sections and keys match without case. It also checks that an HL7Listener refuses to
''' start before the components are registered.
''' </summary>
Public Class EngineTests

    <Fact>
    Public Sub SetMyStringThenGetMyStringReadsTheValueBack()
        Dim strFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString & ".ini")
        Try
            Assert.Equal("none", GetMyString("Listener", "Port", strFile, "none"))
            Assert.True(SetMyString("Listener", "Port", "5001", strFile))
            Assert.True(SetMyString("Listener", "Name", "Lab", strFile))
            ' Writing LISTENER/port replaces the value stored under Listener/Port rather than
            ' adding a second key.
            Assert.True(SetMyString("LISTENER", "port", "5002", strFile))
            Assert.Equal("5002", GetMyString("Listener", "Port", strFile))
            Assert.Equal("Lab", GetMyString("listener", "NAME", strFile))
            Assert.Equal("none", GetMyString("Other", "Port", strFile, "none"))
        Finally
            IO.File.Delete(strFile)
        End Try
    End Sub

    <Fact>
    Public Sub AListenerWithoutActivationRefusesToStart()
        Dim oListener As New HL7Listener()
        oListener.PortNumber = FreePort()
        Assert.False(oListener.Start())
        Assert.StartsWith("Components must be registered", oListener.LastError)
    End Sub
End Class
