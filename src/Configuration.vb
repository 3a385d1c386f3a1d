Imports System.IO
Imports System.Xml.Serialization

Namespace OneClickHelp.Configuration
    ''' <summary>The project settings, kept as XML in the project file.</summary>
    Public Class PropertyGrid
        Public FileFolder As String = ""
        Public HeaderOn As Boolean = True
        Public FooterOn As Boolean = False
        Public IsOpenWordFile As Boolean = False
        ''' <summary>"CHM", or "HTML" for a help that is also read as plain pages from index.html.</summary>
        Public TypeCompiledHelp As String = "CHM"
        Public startPages As String = ""
        Public ProgramBeforeWord2Html As String = ""
        Public ProgramAfterWord2Html As String = ""
        Public ProgramAfterHtml2Htmls As String = ""
        Public ProgramAfterBackHome As String = ""
        Public ProgramAfterBuildChmFiles As String = ""
        Public ProgramAfterChmCompilation As String = ""
        Public ProgramAfterDeCompile As String = ""
    End Class

    ''' <summary>The window of the project settings: loads them from the project file and saves them back.</summary>
    Public Class frmPropertyGrid
        Inherits Form
        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(PropertyGrid))
        Private ReadOnly m_projectFile As String
        Public Project As New PropertyGrid

        Public Sub New(ByVal projectFile As String)
            m_projectFile = projectFile
            If File.Exists(projectFile) Then
                Using stream As FileStream = File.OpenRead(projectFile)
                    Project = CType(Serializer.Deserialize(stream), PropertyGrid)
                End Using
            End If
        End Sub

        Public Sub SaveConfiguration(ByVal project As PropertyGrid)
            Using stream As FileStream = File.Create(m_projectFile)
                Serializer.Serialize(stream, project)
            End Using
        End Sub
    End Class
End Namespace
