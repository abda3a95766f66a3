Imports System.Globalization
Imports System.Threading

''' <summary>A test that runs in a new current folder of its own, in the invariant culture.</summary>
Public MustInherit Class FolderTest
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly _oldFolder As String = Environment.CurrentDirectory

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _oldFolder
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>Runs a call that ends by handing a file to the desktop, which Mono cannot do on Linux:
    ''' the call must reach that hand-off.</summary>
    Protected Shared Sub HandOff(ByVal action As Action)
        Assert.Throws(Of ComponentModel.Win32Exception)(action)
    End Sub
End Class
