''' <summary>
''' Numbered option sets for output language, grid layout template, and target form type.
''' </summary>
Public Enum EnumLanguage
    VBDotNet = 0
    CSharp = 1
End Enum

Public Enum EnumTemplate
    GridOnTop = 0
    GridOnTab = 1
End Enum

Public Enum EnumOutputForm
    WebForm = 0
    WindowForm = 1
    SmartDevice = 2
End Enum
