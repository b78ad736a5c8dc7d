Imports System.IO

''' <summary>
''' Writes a shortcut file: the target, its folder, arguments, hotkey and description as
''' key=value lines.
''' </summary>
Public Class ShortcutController
    Implements IDisposable

    Private ReadOnly linkPath As String
    Public Property Description As String
    Public Property Hotkey As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property Arguments As String

    Public Sub New(linkPath As String)
        Me.linkPath = linkPath
    End Sub

    Public Sub Save()
        File.WriteAllLines(linkPath, {"[Shortcut]", "Target=" & TargetPath, "WorkingDirectory=" & WorkingDirectory,
                                      "Arguments=" & Arguments, "Hotkey=" & Hotkey, "Description=" & Description})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
