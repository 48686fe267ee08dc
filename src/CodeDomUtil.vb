' Writes CodeDom trees to source files in C# or Visual Basic. The Generate overloads funnel into
' one another: a namespace is wrapped in a new compile unit, a language value picks a provider,
' and the provider overload does the writing. FileExtension gives the extension that a chosen
' provider uses, and BinaryOperatorForNULL picks the comparison operator for a type.
Imports System
Imports System.IO
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.CSharp

Public NotInheritable Class CodeDomUtil
    Public Sub New()

    End Sub
    Public Shared Function FileExtension(ByVal provider As CodeDomProvider) As String
        ' Providers may report the extension with or without a dot; either way the result starts
        ' with one, e.g. "cs" becomes ".cs".
        If provider.FileExtension.StartsWith(".") Then
            FileExtension = provider.FileExtension
        Else
            FileExtension = "." + provider.FileExtension
        End If
        provider = Nothing
    End Function

    Public Shared Function FileExtension(ByVal language As EnumLanguage) As String
        Dim provider As CodeDomProvider
        Select Case language
            Case EnumLanguage.CSharp
                provider = New CSharpCodeProvider
            Case EnumLanguage.VBDotNet
                provider = New VBCodeProvider
        End Select

        FileExtension = FileExtension(provider)

        provider = Nothing
    End Function

    Public Shared Sub Generate(ByVal outputFileName As String, _
                       ByVal provider As CodeDomProvider, _
                       ByVal compileunit As CodeCompileUnit)

        Dim codegen As ICodeGenerator
        Dim textwriter As IndentedTextWriter


        codegen = provider.CreateGenerator

        ' Passing False means an existing file is overwritten rather than appended to, and nested
        ' code is indented by four spaces.
        textwriter = New IndentedTextWriter(New StreamWriter(outputFileName, False), "    ")

        Try
            codegen.GenerateCodeFromCompileUnit(compileunit, textwriter, New CodeGeneratorOptions)

            textwriter.Flush()
        Finally
            textwriter.Close()
        End Try
        textwriter = Nothing


        codegen = Nothing

    End Sub
    Public Shared Sub Generate(ByVal outputFileName As String, _
        ByVal language As EnumLanguage, _
        ByVal compileunit As CodeCompileUnit)

        Dim provider As CodeDomProvider
        Select Case language
            Case EnumLanguage.CSharp
                provider = New CSharpCodeProvider
            Case EnumLanguage.VBDotNet
                provider = New VBCodeProvider
        End Select

        Generate(outputFileName, provider, compileunit)
        provider = Nothing

    End Sub
    Public Shared Sub Generate(ByVal outputFileName As String, _
                        ByVal language As EnumLanguage, _
                        ByVal _namespace As CodeNamespace)


        Dim compileunit As New CodeCompileUnit

        compileunit.Namespaces.Add(_namespace)

        Generate(outputFileName, language, compileunit)

        compileunit = Nothing

    End Sub
    ''' <summary>
    ''' Byte arrays are compared by reference and every other type by value. The match is made on
    ''' Type.Name, so any type named Byte[] takes the first branch.
    ''' </summary>
    Public Shared Function BinaryOperatorForNULL(ByVal type As Type) As CodeBinaryOperatorType
        Dim typename As String = type.Name
        Select Case typename
            Case GetType(Byte()).Name
                Return CodeBinaryOperatorType.IdentityEquality
            Case Else
                Return CodeBinaryOperatorType.ValueEquality
        End Select

    End Function

End Class
