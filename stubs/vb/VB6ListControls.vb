' Stand-in for the VB6 compatibility library's drive, folder and file lists, which are not on this
' machine: plain WinForms lists with the members Form1 uses.
Imports System.IO

Namespace Microsoft.VisualBasic.Compatibility.VB6

    ''' <summary>The machine's drives (mount points here); Drive is the chosen one.</summary>
    Public Class DriveListBox
        Inherits ComboBox

        Public Sub New()
            DropDownStyle = ComboBoxStyle.DropDownList
            For Each oDrive As DriveInfo In DriveInfo.GetDrives()
                Items.Add(oDrive.Name)
            Next
        End Sub

        Public Property Drive() As String
            Get
                Return CStr(SelectedItem)
            End Get
            Set(ByVal Value As String)
                SelectedItem = Value
            End Set
        End Property
    End Class

    ''' <summary>The parent and the sub-folders of Path; a double-click opens a folder before the form's handler runs, as in VB6.</summary>
    Public Class DirListBox
        Inherits ListBox

        Private sPath As String

        Public Sub New()
            Path = Directory.GetCurrentDirectory()
        End Sub

        Public Property Path() As String
            Get
                Return sPath
            End Get
            Set(ByVal Value As String)
                sPath = System.IO.Path.GetFullPath(Value)
                Items.Clear()
                Dim oParent As DirectoryInfo = Directory.GetParent(sPath)
                If oParent IsNot Nothing Then Items.Add(oParent.FullName)
                For Each sDir As String In Directory.GetDirectories(sPath)
                    Items.Add(sDir)
                Next
            End Set
        End Property

        Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
            If SelectedItem IsNot Nothing Then Path = CStr(SelectedItem)
            MyBase.OnDoubleClick(e)
        End Sub
    End Class

    ''' <summary>The files of Path that match Pattern (patterns separated by ";"); FileName is the chosen one.</summary>
    Public Class FileListBox
        Inherits ListBox

        Private sPath As String = Directory.GetCurrentDirectory()
        Private sPattern As String = "*"

        Public Property Path() As String
            Get
                Return sPath
            End Get
            Set(ByVal Value As String)
                sPath = System.IO.Path.GetFullPath(Value)
                Fill()
            End Set
        End Property

        Public Property Pattern() As String
            Get
                Return sPattern
            End Get
            Set(ByVal Value As String)
                sPattern = Value
                Fill()
            End Set
        End Property

        Public ReadOnly Property FileName() As String
            Get
                Return CStr(SelectedItem)
            End Get
        End Property

        Private Sub Fill()
            Items.Clear()
            For Each sOne As String In sPattern.Split(";"c)
                ' "*.*" means every file, as on Windows, also those without a dot.
                For Each sFile As String In Directory.GetFiles(sPath, If(sOne = "*.*", "*", sOne))
                    Items.Add(System.IO.Path.GetFileName(sFile))
                Next
            Next
        End Sub
    End Class

End Namespace
