' Generates an application's source files and, optionally, its project files from a shared
' settings object and a collection of controls. GenerateOutput first has a table wrapper write the
' data access class, then has a form wrapper write the presentation layer, and then, when
' BuildAssociatedFiles is True, writes the project files for the chosen output form as XML. Each
' generator reads the same CommonProperty instance, and each form wrapper receives the same
' Controls collection, so both must be set before GenerateOutput runs. Output paths are built by
' joining CommonProperty.Path, a backslash and a file name.
Option Explicit On

Imports System.Xml
Public NotInheritable Class Template
    ''' <summary>
    ''' Handed as the same object reference to whichever form wrapper runs; Template itself never
    ''' reads its items.
    ''' </summary>
    Private m_colControls As Collection
    ''' <summary>
    ''' Every generator created in GenerateOutput reads this instance, so its settings decide file
    ''' names, language, output form and connection type.
    ''' </summary>
    Private m_oCommonProperty As CommonProperty
    ''' <summary>
    ''' Defaults to True, so a new Template writes project files unless the caller turns this off.
    ''' </summary>
    Private m_bBuildAssociatedFiles As Boolean = True

    ''' <summary>
    ''' Creates both objects so a freshly built Template never hands Nothing to the wrappers unless
    ''' a setter later replaces them with Nothing.
    ''' </summary>
    Public Sub New()
        m_oCommonProperty = New CommonProperty
        m_colControls = New Collection
    End Sub

    ''' <summary>
    ''' When False, GenerateOutput writes only the data access class and the presentation layer, and
    ''' skips every project, webinfo and web.config file.
    ''' </summary>
    Public Property BuildAssociatedFiles() As Boolean
        Get
            Return m_bBuildAssociatedFiles
        End Get
        Set(ByVal Value As Boolean)
            m_bBuildAssociatedFiles = Value
        End Set
    End Property

    ''' <summary>
    ''' Generators are created inside GenerateOutput, so they see whatever instance is assigned here
    ''' at the moment of that call.
    ''' </summary>
    Public Property CommonProperty() As CommonProperty
        Get
            Return m_oCommonProperty
        End Get
        Set(ByVal Value As CommonProperty)
            m_oCommonProperty = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the caller's collection itself, so later changes the caller makes to it
    ''' are visible to the next GenerateOutput.
    ''' </summary>
    Public Property Controls() As Collection
        Get
            Return m_colControls
        End Get

        Set(ByVal Value As Collection)
            m_colControls = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs three steps in a fixed order: the data class, then the presentation layer, then the
    ''' project files. An OutputType that matches none of the three cases produces no presentation
    ''' layer and no project file.
    ''' </summary>
    Public Sub GenerateOutput()
        'Build class files
        CreateDataAccessLayer()
        CreatePresentationLayer()

        'Build project files
        If BuildAssociatedFiles Then

            ' Each output form has its own project format, and only the web form also gets a
            ' .webinfo file and a web.config.
            Select Case Me.CommonProperty.OutputType
                Case EnumOutputForm.WindowForm
                    ProjectFileWindowsForm()
                Case EnumOutputForm.SmartDevice
                    ProjectFileSmartDevice()
                Case EnumOutputForm.WebForm
                    BuildWebProject()
            End Select
        End If

    End Sub


    ''' <summary>
    ''' Builds the web project name from Path and ProjectFileName and passes it to the project and
    ''' webinfo writers; web.config always goes directly into Path. For example, Path "C:\Out",
    ''' ProjectFileName "Demo" and C# give "C:\Out\Demo.csproj".
    ''' </summary>
    Private Sub BuildWebProject()
        Dim strProjectFileName, strWebConfig As String

        Select Case Me.CommonProperty.Language
            Case EnumLanguage.CSharp
                ' The two literals join to ".csproj"; the VB branch joins to ".vbproj" in the same
                ' way.
                strProjectFileName = Me.CommonProperty.Path & "\" & Me.CommonProperty.ProjectFileName & ".cs" & "proj"
            Case EnumLanguage.VBDotNet
                strProjectFileName = Me.CommonProperty.Path & "\" & Me.CommonProperty.ProjectFileName & ".vb" & "proj"
        End Select

        strWebConfig = Me.CommonProperty.Path & "\" & "web.config"

        BuildProjectFile_WebForm(strProjectFileName)
        ' Receives the full project path and appends ".webinfo" to it, so for the example above
        ' the file is "C:\Out\Demo.csproj.webinfo".
        BuildWebInfoFile_WebForm(strProjectFileName)
        BuildWebConfigFile_WebForm(strWebConfig)

    End Sub

    ''' <summary>
    ''' Writes a web.config whose single system.web section sets compilation to debug with the
    ''' project's language, Windows authentication, and impersonation turned off.
    ''' </summary>
    Private Sub BuildWebConfigFile_WebForm(ByVal outputfile As String)
        Dim objXmlWriter As New XmlTextWriter(outputfile, System.Text.Encoding.UTF8)


        With objXmlWriter
            ' Passing True writes an XML declaration marked standalone.
            .WriteStartDocument(True)
            .WriteStartElement("configuration")

            .WriteStartElement("system.web")
            .WriteStartElement("compilation")


            .WriteStartAttribute("debug")
            .WriteString("true")
            .WriteEndAttribute()

            .WriteStartAttribute("defaultLanguage")
            ' Writes "c#" or "vb"; a Language value that matches neither case leaves the
            ' defaultLanguage attribute empty.
            Select Case Me.CommonProperty.Language
                Case EnumLanguage.CSharp
                    .WriteString("c#")
                Case EnumLanguage.VBDotNet
                    .WriteString("vb")
            End Select
            .WriteEndAttribute()
            ' Closes compilation; authentication and identity then become its siblings under
            ' system.web.
            .WriteEndElement()

            .WriteStartElement("authentication")
            .WriteStartAttribute("mode")
            .WriteString("Windows")
            .WriteEndAttribute()
            .WriteEndElement()

            .WriteStartElement("identity")
            .WriteStartAttribute("impersonate")
            .WriteString("false")
            .WriteEndAttribute()
            .WriteEndElement()


            ' The two end calls close system.web and then configuration, so each start element in
            ' this method has a matching end.
            .WriteEndElement()
            .WriteEndElement()



            .WriteEndDocument()
            .Flush()
            .Close()
        End With

    End Sub

    Private Sub BuildWebInfoFile_WebForm(ByVal outputfile As String)
        Dim strExt As String = ".vb"
        If Me.CommonProperty.Language = EnumLanguage.CSharp Then
            strExt = ".cs"
        End If
        Dim objWriter As New XmlTextWriter(outputfile & ".webinfo", System.Text.Encoding.UTF8)

        With objWriter
            .WriteStartDocument(True)
            .WriteStartElement("VisualStudioUNCWeb")

            .WriteStartElement("Web")

            .WriteStartAttribute("URLPath")
            .WriteString("http://localhost/" & Me.CommonProperty.ProjectFileName & "/" & Me.CommonProperty.ProjectFileName & strExt & "proj")
            .WriteEndAttribute()

            .WriteEndElement()

            .WriteEndElement()


            .WriteEndDocument()
            .Flush()
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Writes the web project file: a VisualStudioProject root with one child element named for the
    ''' language, holding Build (Settings, References, Imports) and then Files. Any language other
    ''' than C# produces the VisualBasic element and ".vb" source names.
    ''' </summary>
    Private Sub BuildProjectFile_WebForm(ByVal outputfile As String)
        Dim ProjectFileType As String = "VisualBasic"
        Dim FileTypeExt As String = ".vb"
        If Me.CommonProperty.Language = EnumLanguage.CSharp Then
            ProjectFileType = "CSHARP"
            FileTypeExt = ".cs"
        End If

        Dim objXmlWriter As New XmlTextWriter(outputfile, System.Text.Encoding.UTF8)
        With objXmlWriter
            .WriteStartDocument(True)
            .WriteStartElement("VisualStudioProject")

            .WriteStartElement(ProjectFileType)
            .WriteStartAttribute("ProjectType")
            .WriteString("Web")
            .WriteEndAttribute()

            '/Build
            .WriteStartElement("Build")
            '/Settings
            .WriteStartElement("Settings")
            .WriteStartAttribute("StartupObject")
            ' The startup object always carries the fixed "Sample." prefix before FormName, e.g.
            ' "Sample.Orders".
            .WriteString("Sample." & Me.CommonProperty.FormName)
            .WriteEndAttribute()
            ' Closes Settings only; Build stays open so References and Imports are nested inside
            ' it.
            .WriteEndElement()

            ' /references
            .WriteStartElement("References")
            Dim references() As String = {"System",
                                          "System.Data",
                                          "System.Web",
                                          "System.Drawing",
                                          "System.Xml"
                                         }

            Dim reference As String
            ' Each reference writes the same text as both Name and AssemblyName.
            For Each reference In references
                .WriteStartElement("Reference")
                .WriteStartAttribute("Name")
                .WriteString(reference)
                .WriteEndAttribute()

                .WriteStartAttribute("AssemblyName")
                .WriteString(reference)
                .WriteEndAttribute()
                .WriteEndElement()
            Next
            ' Closes References, leaving Build open for the Imports element.
            .WriteEndElement()

            ' /namespace imports
            .WriteStartElement("Imports")

            Dim [imports]() As String = {"Microsoft.VisualBasic",
                                       "System",
                                       "System.Collections",
                                       "System.Configuration",
                                       "System.Data",
                                       "System.Drawing",
                                       "System.Web",
                                       "System.Web.UI",
                                       "System.Web.UI.HtmlControls",
                                       "System.Web.UI.WebControls"
                                      }

            Dim import As String
            For Each import In [imports]

                .WriteStartElement("Import")
                .WriteStartAttribute("Namespace")
                .WriteString(import)
                .WriteEndAttribute()
                .WriteEndElement()

            Next
            ' Closes Imports and then Build, so Files becomes a sibling of Build under the
            ' language element.
            .WriteEndElement()
            .WriteEndElement()

            ' /all  files
            .WriteStartElement("Files")
            .WriteStartElement("Include")

            Dim file As String
            ' Each entry is four pipe-separated fields: RelPath, DependentUpon, SubType and
            ' BuildAction. For FormName "Orders" in VB, the last entry is
            ' "Orders.aspx.vb|Orders.aspx|ASPXCodeBehind|Compile", so the code-behind depends on
            ' its page. The data class entry has an empty second field and so gets no
            ' DependentUpon.
            Dim files() As String = {Me.CommonProperty.DALClassName & FileTypeExt & "||" & "Code" & "|" & "Compile",
                                     Me.CommonProperty.FormName & ".aspx" & "|||" & "Content",
                                     "Web.config|||Content",
                                     Me.CommonProperty.FormName & ".aspx" & FileTypeExt & "|" & Me.CommonProperty.FormName & ".aspx" & "|" & "ASPXCodeBehind" & "|" & "Compile"
                                    }

            For Each file In files
                .WriteStartElement("File")
                .WriteStartAttribute("RelPath")
                ' Each entry is split again for every field, so every entry must keep at least
                ' four fields or indexing past the end throws.
                .WriteString(file.Split("|"c)(0))
                .WriteEndAttribute()

                ' Trim makes a field of only spaces count as empty, so no DependentUpon attribute
                ' is written for it.
                If file.Split("|"c)(1).Trim() <> "" Then
                    .WriteStartAttribute("DependentUpon")
                    .WriteString(file.Split("|"c)(1))
                    .WriteEndAttribute()
                End If


                .WriteStartAttribute("SubType")
                .WriteString(file.Split("|"c)(2))
                .WriteEndAttribute()

                .WriteStartAttribute("BuildAction")
                .WriteString(file.Split("|"c)(3))
                .WriteEndAttribute()
                .WriteEndElement()

            Next
            ' These four ends close Include, Files, the language element and VisualStudioProject,
            ' in that order.
            .WriteEndElement()
            .WriteEndElement()

            .WriteEndElement()
            .WriteEndElement()
            .WriteEndDocument()
            .Flush()
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Writes the smart device project file "Path\ProjectFileName" plus ".vbdproj" or ".csdproj",
    ''' with an EVisualBasic or ECSHARP element. It has the same layout as the Windows project, plus
    ''' a Platform and a Config inside Settings and a Platform and Private flag on each reference.
    ''' </summary>
    Private Sub ProjectFileSmartDevice()
        Dim ProjectFileType As String = "EVisualBasic"
        Dim ProjectFileExt As String = ".vbdproj"
        Dim FileTypeExt As String = ".vb"
        If Me.CommonProperty.Language = EnumLanguage.CSharp Then
            ProjectFileType = "ECSHARP"
            ProjectFileExt = ".csdproj"
            FileTypeExt = ".cs"
        End If


        Dim objXmlWriter As New XmlTextWriter(Me.CommonProperty.Path & "\" & Me.CommonProperty.ProjectFileName & ProjectFileExt, System.Text.Encoding.UTF8)

        With objXmlWriter
            .WriteStartDocument(True)
            .WriteStartElement("VisualStudioProject")
            .WriteStartElement(ProjectFileType)
            '/Build
            .WriteStartElement("Build")
            '/Settings
            .WriteStartElement("Settings")
            .WriteStartAttribute("StartupObject")
            .WriteString("Sample." & Me.CommonProperty.FormName)
            .WriteEndAttribute()
            ' Platform and Config are written as children of Settings, before Settings is closed.
            .WriteStartElement("Platform")
            .WriteStartAttribute("Name")
            .WriteString("Pocket PC")
            .WriteEndAttribute()
            .WriteEndElement()
            .WriteStartElement("Config")
            .WriteStartAttribute("Name")
            .WriteString("Debug|Pocket PC")
            .WriteEndAttribute()
            .WriteEndElement()
            ' Closes Settings; Build stays open for References and Imports.
            .WriteEndElement()

            ' Each entry is "platform|assembly"; the first field becomes the Platform attribute,
            ' and the second becomes both Name and AssemblyName. "System" appears twice because it
            ' is listed once for each platform.
            Dim references() As String = {"Pocket PC|System",
                                          "Pocket PC|System.Data",
                                          "Pocket PC|System.Windows.Forms",
                                          "Pocket PC|System.Drawing",
                                          "Pocket PC|System.Xml",
                                          "Pocket PC|System.Data.SqlServerCe",
                                          "Pocket PC|mscorlib",
                                          "Pocket PC|System.Data.Common",
                                          "Pocket PC|Microsoft.WindowsCE.Forms",
                                          "Pocket PC-Designer|Microsoft.CF.WindowsCE.Forms",
                                          "Pocket PC-Designer|System.CF.Design",
                                          "Pocket PC-Designer|System.CF.Design.UI",
                                          "Pocket PC-Designer|System.CF.Windows.Forms",
                                          "Pocket PC-Designer|System.CF.Drawing",
                                          "Pocket PC-Designer|System"
                                         }
            ' /references
            .WriteStartElement("References")
            Dim reference As String
            For Each reference In references
                .WriteStartElement("Reference")

                .WriteStartAttribute("Platform")
                .WriteString(reference.Split("|"c)(0))
                .WriteEndAttribute()

                .WriteStartAttribute("Name")
                .WriteString(reference.Split("|"c)(1))
                .WriteEndAttribute()

                .WriteStartAttribute("AssemblyName")
                .WriteString(reference.Split("|"c)(1))
                .WriteEndAttribute()

                .WriteStartAttribute("Private")
                .WriteString("False")
                .WriteEndAttribute()
                .WriteEndElement()
            Next

            ' Within GenerateOutput this method runs only for SmartDevice, so the OleDb connection
            ' type decides the test. That matches the case where CreateDataAccessLayer uses
            ' ADOCeTableWrapper, whose project then also gets these two references.
            If Me.CommonProperty.OutputType = EnumOutputForm.SmartDevice AndAlso _
                Me.CommonProperty.ConnectionType = DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb Then

                ' Add other references 
                Dim otherReferences() As String = {"Pocket PC|InTheHand.Data.Adoce",
                                              "Pocket PC|InTheHand.Interop"
                                             }

                For Each reference In otherReferences
                    .WriteStartElement("Reference")

                    .WriteStartAttribute("Platform")
                    .WriteString(reference.Split("|"c)(0))
                    .WriteEndAttribute()

                    .WriteStartAttribute("Name")
                    .WriteString(reference.Split("|"c)(1))
                    .WriteEndAttribute()

                    .WriteStartAttribute("AssemblyName")
                    .WriteString(reference.Split("|"c)(1))
                    .WriteEndAttribute()

                    .WriteStartAttribute("Private")
                    .WriteString("False")
                    .WriteEndAttribute()
                    .WriteEndElement()
                Next
            End If
            ' Closes References after both the fixed and the conditional references, so the extra
            ' ones stay in the same list.
            .WriteEndElement()


            ' /namespace imports
            .WriteStartElement("Imports")

            Dim [imports]() As String = {"Microsoft.VisualBasic",
                                          "System",
                                          "System.Collections",
                                          "System.Data",
                                          "System.Drawing",
                                          "System.Configuration",
                                          "System.Diagnostics",
                                          "System.Windows.Forms"
                                         }


            Dim import As String
            For Each import In [imports]

                .WriteStartElement("Import")
                .WriteStartAttribute("Namespace")
                .WriteString(import)
                .WriteEndAttribute()
                .WriteEndElement()

            Next
            ' Closes Imports and then Build, so Files is placed beside Build.
            .WriteEndElement()
            .WriteEndElement()

            ' These entries have three fields (RelPath, SubType, BuildAction) and no
            ' DependentUpon, so the loop below reads indexes 0 to 2. For FormName "Main" in C#,
            ' the first entry is "Main.cs|Form|Compile".
            Dim files() As String = {Me.CommonProperty.FormName & FileTypeExt & "|Form|Compile",
                                          Me.CommonProperty.DALClassName & FileTypeExt & "|Code|Compile"
                                         }

            ' /all  files
            .WriteStartElement("Files")
            .WriteStartElement("Include")

            Dim file As String
            For Each file In files
                .WriteStartElement("File")
                .WriteStartAttribute("RelPath")
                .WriteString(file.Split("|"c)(0))
                .WriteEndAttribute()

                .WriteStartAttribute("SubType")
                .WriteString(file.Split("|"c)(1))
                .WriteEndAttribute()

                .WriteStartAttribute("BuildAction")
                .WriteString(file.Split("|"c)(2))
                .WriteEndAttribute()
                .WriteEndElement()

            Next
            ' Closes Include; the next three ends close Files, the language element and
            ' VisualStudioProject.
            .WriteEndElement()

            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndDocument()
            .Flush()
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Writes the Windows Forms project file "Path\ProjectFileName" plus ".vbproj" or ".csproj". It
    ''' has the same structure as the smart device project, but with no Platform or Config settings,
    ''' and its references carry only Name and AssemblyName.
    ''' </summary>
    Private Sub ProjectFileWindowsForm()
        Dim ProjectFileType As String = "VisualBasic"
        Dim ProjectFileExt As String = ".vbproj"
        Dim FileTypeExt As String = ".vb"
        If Me.CommonProperty.Language = EnumLanguage.CSharp Then
            ProjectFileType = "CSHARP"
            ProjectFileExt = ".csproj"
            FileTypeExt = ".cs"
        End If



        Dim objXmlWriter As New XmlTextWriter(Me.CommonProperty.Path & "\" & Me.CommonProperty.ProjectFileName & ProjectFileExt, System.Text.Encoding.UTF8)

        With objXmlWriter
            .WriteStartDocument(True)
            .WriteStartElement("VisualStudioProject")
            .WriteStartElement(ProjectFileType)
            '/Build
            .WriteStartElement("Build")
            '/Settings
            .WriteStartElement("Settings")
            .WriteStartAttribute("StartupObject")
            .WriteString("Sample." & Me.CommonProperty.FormName)
            .WriteEndAttribute()
            ' Closes Settings; Build remains open until after Imports.
            .WriteEndElement()

            ' /references
            .WriteStartElement("References")
            Dim references() As String = {"System",
                                          "System.Data",
                                          "System.Windows.Forms",
                                          "System.Drawing",
                                          "System.Xml"
                                         }

            Dim reference As String
            ' As in the web project, each assembly name is written as both Name and AssemblyName.
            For Each reference In references
                .WriteStartElement("Reference")
                .WriteStartAttribute("Name")
                .WriteString(reference)
                .WriteEndAttribute()

                .WriteStartAttribute("AssemblyName")
                .WriteString(reference)
                .WriteEndAttribute()
                .WriteEndElement()
            Next
            .WriteEndElement()


            ' /namespace imports
            .WriteStartElement("Imports")

            Dim [imports]() As String = {"Microsoft.VisualBasic",
                                          "System",
                                          "System.Collections",
                                          "System.Data",
                                          "System.Drawing",
                                          "System.Diagnostics",
                                          "System.Windows.Forms"
                                         }


            Dim import As String
            For Each import In [imports]

                .WriteStartElement("Import")
                .WriteStartAttribute("Namespace")
                .WriteString(import)
                .WriteEndAttribute()
                .WriteEndElement()

            Next
            .WriteEndElement()
            ' Closes Imports and then Build.
            .WriteEndElement()

            ' Same three-field layout as the smart device file list: the form file is marked Form
            ' and the data class Code, and both are compiled.
            Dim files() As String = {Me.CommonProperty.FormName & FileTypeExt & "|Form|Compile",
                                          Me.CommonProperty.DALClassName & FileTypeExt & "|Code|Compile"
                                         }

            ' /all  files
            .WriteStartElement("Files")
            .WriteStartElement("Include")

            Dim file As String
            For Each file In files
                .WriteStartElement("File")
                .WriteStartAttribute("RelPath")
                .WriteString(file.Split("|"c)(0))
                .WriteEndAttribute()

                .WriteStartAttribute("SubType")
                .WriteString(file.Split("|"c)(1))
                .WriteEndAttribute()

                .WriteStartAttribute("BuildAction")
                .WriteString(file.Split("|"c)(2))
                .WriteEndAttribute()
                .WriteEndElement()

            Next
            ' Closes Include, then Files, the language element and the root in that order.
            .WriteEndElement()

            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndDocument()
            .Flush()
            .Close()
        End With
    End Sub

#Region "Private Method"

    ''' <summary>
    ''' Picks a form wrapper by OutputType and gives it this template's settings and controls
    ''' collection before calling its create method. The smart device wrapper is also driven through
    ''' CreateWindowForm.
    ''' </summary>
    Private Sub CreatePresentationLayer()
        Select Case Me.CommonProperty.OutputType

            Case EnumOutputForm.WindowForm

                With New WindowFormWrapper
                    .CommonProperty = Me.CommonProperty
                    .Controls = m_colControls
                    .CreateWindowForm()
                End With

            Case EnumOutputForm.WebForm

                With New WebFormWrapper
                    .CommonProperty = Me.CommonProperty
                    .Controls = m_colControls
                    .CreateWebForm()
                End With

            Case EnumOutputForm.SmartDevice

                With New SmartClientWrapper
                    .CommonProperty = Me.CommonProperty
                    .Controls = m_colControls
                    .CreateWindowForm()
                End With
        End Select

    End Sub

    ''' <summary>
    ''' Picks the data class generator from two settings: OleDb gives ADOCeTableWrapper for
    ''' SmartDevice and OleDbClientTableWrapper otherwise, and SqlClient gives SQLCeTableWrapper for
    ''' SmartDevice and SQLClientTableWrapper otherwise. Any other connection type writes no data
    ''' class. The controls collection is not passed here.
    ''' </summary>
    Private Sub CreateDataAccessLayer()

        Select Case Me.CommonProperty.ConnectionType

            Case DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb

                If Me.CommonProperty.OutputType = EnumOutputForm.SmartDevice Then

                    With New ADOCeTableWrapper
                        .CommonProperty = Me.CommonProperty
                        .GenerateTableWrapper()
                    End With

                Else
                    With New OleDbClientTableWrapper
                        .CommonProperty = Me.CommonProperty
                        .GenerateTableWrapper()
                    End With
                End If

            Case DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT

                If Me.CommonProperty.OutputType = EnumOutputForm.SmartDevice Then

                    With New SQLCeTableWrapper
                        .CommonProperty = Me.CommonProperty
                        .GenerateTableWrapper()
                    End With

                Else
                    With New SQLClientTableWrapper
                        .CommonProperty = Me.CommonProperty
                        .GenerateTableWrapper()
                    End With
                End If
        End Select

    End Sub
#End Region

End Class
