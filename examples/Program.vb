''' <summary>
''' Does the caller's part: reads a table's columns, builds the control list that the wrappers
''' expect, fills the settings and calls Template.GenerateOutput.
''' usage: Codestarter.Example.exe connectionString table WindowForm|WebForm|SmartDevice VBDotNet|CSharp GridOnTop|GridOnTab outputFolder
''' </summary>
Public Module Program

    ''' <summary>
    ''' Exactly six arguments are required. Any other count prints the usage line to standard error
    ''' and returns exit code 2. A completed run returns 0.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 6 Then
            Console.Error.WriteLine("usage: Codestarter.Example.exe connectionString table WindowForm|WebForm|SmartDevice VBDotNet|CSharp GridOnTop|GridOnTab outputFolder")
            Return 2
        End If
        ' CreateDirectory makes the output folder and any missing parent folders, and does nothing
        ' if the folder already exists. The generators write their files into this folder, so it
        ' must exist before GenerateOutput runs.
        IO.Directory.CreateDirectory(args(5))

        Dim oTemplate As New Template
        With oTemplate.CommonProperty
            .ConnectionType = DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT
            .ConnectionString = args(0)
            ' Every name comes from the table argument. For table Products, DataSource becomes
            ' \Program Files\Sample\Products.sdf, the class is ProductsData, the form ProductsForm
            ' and the project ProductsProject.
            .DataSource = "\Program Files\Sample\" & args(1) & ".sdf"
            .TableName = args(1)
            .DALClassName = args(1) & "Data"
            .FormName = args(1) & "Form"
            .ProjectFileName = args(1) & "Project"
            .Path = args(5)
            ' Enum.Parse is called without ignoreCase here, so the three arguments must match the
            ' member names exactly, as in WebForm. Any other text throws ArgumentException.
            .OutputType = [Enum].Parse(GetType(EnumOutputForm), args(2))
            .Language = [Enum].Parse(GetType(EnumLanguage), args(3))
            .Template = [Enum].Parse(GetType(EnumTemplate), args(4))
            ' Nothing is the value that the wrappers' hidden-column checks treat as no column
            ' hidden.
            .HideColumns = New Integer() {}
            .HiddenColumnNames = Nothing
            .HideColumnsNewIndex = ""
            .Controls = BuildControls(args(0), args(1))
        End With
        oTemplate.Controls = oTemplate.CommonProperty.Controls
        oTemplate.GenerateOutput()

        ' Lists every file in the folder, including files left from earlier runs, not only the
        ' ones just written.
        For Each file As String In IO.Directory.GetFiles(args(5))
            Console.WriteLine(file)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' ListView lvwData; per column a Label and an input control bound to it (a ComboBox for a
    ''' foreign key, showing the referenced table's first text column); then the four buttons.
    ''' </summary>
    Public Function BuildControls(ByVal connectionString As String, ByVal tableName As String) As Collection
        Dim client As New CSQLClient
        client.ConnectionString = connectionString
        Dim colControls As New Collection
        colControls.Add(New ControlWrapper(New ListView, "lvwData"))

        ' Columns arrive in ordinal order, so the label and input pairs follow the table's column
        ' order. A missing table makes GetColumns throw ArgumentException.
        For Each col As ColumnInfo In client.GetColumns(tableName)
            colControls.Add(New ControlWrapper(New Label, "lbl" & col.COLUMN_NAME, col.COLUMN_NAME))
            Dim input As ControlWrapper
            If col.FOREIGN_KEY Then
                Dim combo As New ComboBox
                ' The key column is the fallback display member. The first String column of the
                ' referenced table replaces it, and if that table has no String column the key
                ' column stays. This DisplayMember later becomes the display column that
                ' GetRecords joins in.
                combo.ValueMember = col.FOREIGN_KEY_COLUMN_NAME
                combo.DisplayMember = col.FOREIGN_KEY_COLUMN_NAME
                For Each foreignColumn As ColumnInfo In client.GetColumns(col.FOREIGN_KEY_TABLE_NAME)
                    If foreignColumn.CLRType Is GetType(String) Then
                        combo.DisplayMember = foreignColumn.COLUMN_NAME
                        Exit For
                    End If
                Next
                input = New ControlWrapper(combo, "cbo" & col.COLUMN_NAME)
            ElseIf col.CLRType Is GetType(Boolean) Then
                input = New ControlWrapper(New CheckBox, "chk" & col.COLUMN_NAME)
            ElseIf col.CLRType Is GetType(Byte()) Then
                input = New ControlWrapper(New PictureBox, "pic" & col.COLUMN_NAME)
            Else
                input = New ControlWrapper(New TextBox, "txt" & col.COLUMN_NAME)
            End If
            ' The new position starts out equal to the original one, so the controls keep the
            ' table's column order.
            col.ORDINAL_POSITION_NEW = col.ORDINAL_POSITION
            input.DBField = col
            input.LabelText = col.COLUMN_NAME
            colControls.Add(input)
        Next

        For Each button As String In New String() {"Insert", "Update", "Delete", "Cancel"}
            colControls.Add(New ControlWrapper(New Button, "btn" & button, button))
        Next
        Return colControls
    End Function

End Module
