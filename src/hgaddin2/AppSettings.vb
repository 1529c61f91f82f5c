Imports System.IO

Namespace hgaddin2
''' <summary>
''' The settings of one run: the values of the settings dialog and the files and folders derived
''' from them.
''' </summary>
Public NotInheritable Class AppSettings
    Public Const AppProduct As String = "Help Generator"
    Public Const PictureFolderName As String = "images"
    Public Const DefaultDocType As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01 Transitional//EN"">"
    Public Const DefaultUseXhtml As Boolean = False

    Public Shared Property HelpProjectFile As String = ""
    Public Shared Property RootFolder As String = ""
    Public Shared Property HelpProvider As String = ""
    Public Shared Property AddJavaScript As Boolean
    Public Shared Property FramePage As String = ""

    ''' <summary>Back to the defaults, before the dialog values of a run are copied in.</summary>
    Public Shared Sub ResetParameters()
        HelpProjectFile = ""
        RootFolder = ""
        HelpProvider = ""
        AddJavaScript = False
        FramePage = ""
    End Sub

    Public Shared ReadOnly Property AddHelpProvider As Boolean
        Get
            Return Not String.IsNullOrEmpty(HelpProvider)
        End Get
    End Property

    Public Shared ReadOnly Property PictureFolder As String
        Get
            Return Path.Combine(RootFolder, PictureFolderName)
        End Get
    End Property

    ''' <summary>Created when asked for: the XML files are saved into it and nothing else creates it.</summary>
    Public Shared ReadOnly Property XmlFolder As String
        Get
            Return Directory.CreateDirectory(Path.Combine(RootFolder, "xml")).FullName
        End Get
    End Property

    ''' <summary>alias.h beside the help project file; Nothing without one.</summary>
    Public Shared ReadOnly Property AliasFile As String
        Get
            Return BesideHelpProject("alias.h")
        End Get
    End Property

    ''' <summary>map.h beside the help project file; Nothing without one.</summary>
    Public Shared ReadOnly Property MapFile As String
        Get
            Return BesideHelpProject("map.h")
        End Get
    End Property

    ''' <summary>The stylesheet shipped beside hgvb6.dll.</summary>
    Public Shared ReadOnly Property Forms2htmlFile As String
        Get
            Return BesideAddin("forms2html.xsl")
        End Get
    End Property

    ''' <summary>The script for the topic pages, shipped beside hgvb6.dll.</summary>
    Public Shared ReadOnly Property ScriptFile As String
        Get
            Return BesideAddin("script.htm")
        End Get
    End Property

    Private Shared Function BesideHelpProject(ByVal name As String) As String
        If String.IsNullOrEmpty(HelpProjectFile) Then Return Nothing
        Return Path.Combine(Path.GetDirectoryName(HelpProjectFile), name)
    End Function

    Private Shared Function BesideAddin(ByVal name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(AppSettings).Assembly.Location), name)
    End Function
End Class
End Namespace
