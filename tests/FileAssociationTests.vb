Imports Microsoft.Win32

Public Class FileAssociationTests

    <Fact>
    Public Sub WritesTheKeysAndReturnsTrue()
        ' A GUID-suffixed class name keeps this key apart from any existing class key or one left
        ' by an earlier run, while the extension key is fixed and removed in Finally.
        Dim className As String = "FloatViewTest" & Guid.NewGuid().ToString("N")
        Try
            Using form As New Form1()
                Assert.True(form.CreateFileAssociation("fvtest", className, "Test pictures"))
            End Using
            Assert.Equal(className, Registry.ClassesRoot.OpenSubKey(".fvtest").GetValue(""))
            Assert.Equal("Test pictures", Registry.ClassesRoot.OpenSubKey(className).GetValue(""))
            ' The open command quotes both the executable path and the %1 placeholder, so paths
            ' with spaces reach the program as one argument each.
            Assert.Equal("""" & Application.ExecutablePath & """ ""%1""", Registry.ClassesRoot.OpenSubKey(className & "\Shell\Open\Command").GetValue(""))
        Finally
            ' With False, DeleteSubKeyTree does not throw on a missing key, so cleanup also works
            ' when the association was never written.
            Registry.ClassesRoot.DeleteSubKeyTree(".fvtest", False)
            Registry.ClassesRoot.DeleteSubKeyTree(className, False)
        End Try
    End Sub

    <Fact>
    Public Sub ReturnsFalseWhenAWriteThrows()
        Try
            Using form As New Form1()
                ' A 300-character class name exceeds the registry's 255-character limit on key
                ' names, so a write throws, and the method must report False rather than let the
                ' exception out.
                Assert.False(form.CreateFileAssociation(".fvtest", New String("x"c, 300), "Test pictures"))
            End Using
        Finally
            Registry.ClassesRoot.DeleteSubKeyTree(".fvtest", False)
        End Try
    End Sub
End Class
