' Generates an ASP.NET Web Form from a list of Windows Forms controls bound to database fields.
' The output is an .aspx page with one server control per input, plus a code-behind class built
' with CodeDom that lists, loads, inserts, updates and deletes records through the data access
' class named by CommonProperty.DALClassName. CreateWebForm drives the work: ToWebControl renames
' each control and picks its web control type, BuildASPXfile writes the markup, and
' BuildCodeBehind adds every field and method to one CodeTypeDeclaration before CodeDomUtil writes
' it out. The generated page keeps rows in its DataSet fields ds and _ds and in Session under
' "data", "sort" and "currentpage". Its methods call each other by name, so each name one of them
' calls must also be generated into the same class.
Imports System.IO
Imports System.CodeDom.Compiler
Imports System.CodeDom
Imports System.Text

''' <summary>
''' Holds only the settings and the control list. Every generator method reads m_colControls and
''' CommonProperty at the moment it runs, so both must be filled before CreateWebForm is called. The
''' same instance renames the wrapped controls as a side effect.
''' </summary>
Public NotInheritable Class WebFormWrapper

    'Add private field
    Private webformname As String
    Private codebehindfilename As String
    ''' <summary>
    ''' Holds ControlWrapper items in page order. Each For Each loop casts every item to
    ''' ControlWrapper. BuildASPXfile writes rows in this order, so a Label must come just before
    ''' the input it captions, and the four buttons must follow one another.
    ''' </summary>
    Private m_colControls As New Collection

    ''' <summary>
    ''' Supplies FormName (class, file and link name), Path, Language, DALClassName, ConnectionType,
    ''' ConnectionString and HideColumnsNewIndex to the generators below.
    ''' </summary>
    Private m_oCommonProperty As New CommonProperty

    Public Property CommonProperty() As CommonProperty
        Get
            Return m_oCommonProperty
        End Get
        Set(ByVal Value As CommonProperty)
            m_oCommonProperty = Value
        End Set
    End Property

    ''' <summary>
    ''' GenerateFields and ToWebControl read the list through this property, while the other
    ''' generators read m_colControls directly. The getter returns the field itself, so both routes
    ''' see the same collection, including one assigned through the setter.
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
    ''' Builds PopulateList, which reloads both DataSets from the data access class, binds the grid
    ''' through a DataView, turns the first cells into row links and stores the grid table in
    ''' Session("data"). Page_Load runs it on a first request, and the insert, update and delete
    ''' handlers run it after a successful change. Later steps in the same request, above all
    ''' PopulateForm, depend on what it fills.
    ''' </summary>
    Private Function method_PopulateList(ByRef typeDeclaration As CodeTypeDeclaration) As CodeMemberMethod
        'create method
        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            .Name = "PopulateList"

            'call sp
            .Statements.Add(New CodeVariableDeclarationStatement(Me.CommonProperty.DALClassName, _
                "obj_" & Me.CommonProperty.DALClassName, _
                New CodeObjectCreateExpression(New CodeTypeReference(Me.CommonProperty.DALClassName))))
            ' GetRecords is called with True for ds and with False for _ds. ds feeds the grid and
            ' is read by grid position. _ds is read by PopulateForm through ORDINAL_POSITION once
            ' the row has been found by its key.
            .Statements.Add(New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("ds"), _
                    New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("obj_" & Me.CommonProperty.DALClassName), "GetRecords"), _
                        New CodePrimitiveExpression(True), _
                        New CodePrimitiveExpression(String.Empty))))
            ' _ds is filled in the same call as ds so that both come from one read of the data and
            ' match each other row for row when PopulateForm looks up a key.
            .Statements.Add(New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("_ds"), _
                    New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("obj_" & Me.CommonProperty.DALClassName), "GetRecords"), _
                        New CodePrimitiveExpression(False), _
                        New CodePrimitiveExpression(String.Empty))))
            'clear obj
            .Statements.Add(New CodeAssignStatement( _
                  New CodeVariableReferenceExpression("obj_" & Me.CommonProperty.DALClassName), _
                  New CodePrimitiveExpression(Nothing)))

            ' The view wraps ds.Tables(0), so a stored sort order can be applied to the grid
            ' without changing the table that is later saved to Session for paging and sorting.
            .Statements.Add(New CodeVariableDeclarationStatement( _
            GetType(DataView), _
            "dv", _
            New CodeObjectCreateExpression( _
            GetType(DataView), _
                                    New CodeExpression() { _
                                     New CodeArrayIndexerExpression( _
                                                    New CodePropertyReferenceExpression( _
                                                       New CodeVariableReferenceExpression( _
                                                          "ds"), _
                                                       "Tables"), _
                                                       New CodePrimitiveExpression(0)) _
                                                    })))

            ' Session("sort") is Nothing until dgData_SortCommand first stores a sort expression.
            ' Calling ToString on Nothing then throws, and the empty catch leaves the view in
            ' table order. Any expression the view rejects is also swallowed here.
            Dim trycatch1 As New CodeTryCatchFinallyStatement()
            trycatch1.TryStatements.Add(New CodeAssignStatement( _
            New CodePropertyReferenceExpression( _
                New CodeVariableReferenceExpression("dv"), _
                "Sort"), _
            New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                New CodeArrayIndexerExpression( _
                                                    New CodeTypeReferenceExpression( _
                                                        "Session"), _
                                                    New CodeExpression() {New CodePrimitiveExpression("sort")}), "ToString"), _
                                                                                        New CodeExpression() {})))

            trycatch1.CatchClauses.Add(New CodeCatchClause("ex"))

            .Statements.Add(trycatch1)

            .Statements.Add(New CodeAssignStatement( _
                    New CodePropertyReferenceExpression( _
                               New CodeVariableReferenceExpression("dgData"), "DataSource"), _
                       New CodeVariableReferenceExpression("dv")))

            ' A CurrentPageIndex restored from Session can point past the last page once rows are
            ' gone. DataBind then throws, and the catch steps back one page and binds again.
            ' Example: 11 rows at PageSize 5 give page indexes 0 to 2. Deleting the one row on
            ' page 2 leaves 10 rows, so binding with index 2 fails and index 1 is used. Only one
            ' step back is tried.
            Dim trycatch2 As New CodeTryCatchFinallyStatement()

            trycatch2.TryStatements.Add( _
                New CodeMethodInvokeExpression( _
                    New CodeMethodReferenceExpression( _
                      New CodeVariableReferenceExpression("dgData"), "DataBind")))

            ' Visual Basic output gets a catch clause named ex and typed System.Exception. Other
            ' languages get a catch clause with no name and no type.
            If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then
                trycatch2.CatchClauses.Add(New CodeCatchClause( _
                    "ex", New CodeTypeReference("System.Exception")))
            Else
                trycatch2.CatchClauses.Add(New CodeCatchClause())
            End If

            trycatch2.CatchClauses(0).Statements.Add( _
                New CodeAssignStatement( _
                    New CodePropertyReferenceExpression( _
                           New CodeVariableReferenceExpression("dgData"), "CurrentPageIndex"), _
                       New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression( _
                                                                    New CodeVariableReferenceExpression("dgData"), "CurrentPageIndex"), CodeBinaryOperatorType.Subtract, New CodePrimitiveExpression(1))))

            trycatch2.CatchClauses(0).Statements.Add( _
                New CodeMethodInvokeExpression( _
                    New CodeMethodReferenceExpression( _
                      New CodeVariableReferenceExpression("dgData"), "DataBind")))

            .Statements.Add(trycatch2)

            ' BuildHyperLinks must run after binding, because DataBind creates the cells it
            ' rewrites. Without this call the grid would show plain first cells and no param1
            ' attribute for PopulateForm to read.
            .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                New CodeThisReferenceExpression, "BuildHyperLinks")))

            ' Session("data") keeps the unsorted first table of ds, so dgData_Page and
            ' dgData_SortCommand can rebind without calling the data access class again. It is
            ' overwritten on every call, which keeps paging and sorting in step with the last
            ' reload.
            .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                New CodeTypeReferenceExpression("Session"), "Add"), New CodeExpression() { _
                New CodePrimitiveExpression("data"), _
                New CodeArrayIndexerExpression( _
                                                    New CodePropertyReferenceExpression( _
                                                       New CodeVariableReferenceExpression( _
                                                          "ds"), _
                                                       "Tables"), _
                                                       New CodePrimitiveExpression(0)) _
                }))

        End With

        'add main method to type
        typeDeclaration.Members.Add(method)

    End Function

    Private Function method_PopulateForm( _
    ByRef typeDeclaration As CodeTypeDeclaration)
        'create method
        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            .Name = "PopulateForm"
            'declare _rowid for qs
            .Statements.Add(New CodeVariableDeclarationStatement(GetType(System.Int32), "_rowid"))
            'store value in _rowid
            .Statements.Add(New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("_rowid"), _
                    New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression("System.Int32"), "Parse"), New CodeExpression() {New CodeArrayIndexerExpression( _
                    New CodePropertyReferenceExpression( _
                       New CodeTypeReferenceExpression( _
                          "Request"), _
                       "QueryString"), _
                       New CodePrimitiveExpression("rowid"))})))
            'iterate through controls
            Dim cw As ControlWrapper
            Dim icount As Integer = 0
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then

                    Dim value As CodeExpression
                    Dim column As Integer = cw.DBField.ORDINAL_POSITION_NEW

                    Select Case column

                        Case 1
                            value = New CodeArrayIndexerExpression( _
                                New CodePropertyReferenceExpression( _
                                    New CodeArrayIndexerExpression( _
                                        New CodePropertyReferenceExpression( _
                                            New CodeArrayIndexerExpression( _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression("dgData"), "Items"), _
                                                New CodeVariableReferenceExpression("_rowid")), _
                                            "Cells"), _
                                        New CodePrimitiveExpression(column - 1)), _
                                    "Attributes"), _
                                New CodePrimitiveExpression("param1"))

                        Case Else
                            value = New CodePropertyReferenceExpression( _
                                New CodeArrayIndexerExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeArrayIndexerExpression( _
                                            New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression("dgData"), "Items"), _
                                            New CodeVariableReferenceExpression("_rowid")), _
                                        "Cells"), _
                                    New CodePrimitiveExpression(column - 1)), _
                                "Text")

                    End Select

                    If cw.Control.GetType Is GetType(CheckBox) Then

                        Dim condition As New CodeConditionStatement

                        With condition

                            .Condition = New CodeBinaryOperatorExpression(value, _
                                                                         CodeBinaryOperatorType.IdentityInequality, _
                                                                         New CodePrimitiveExpression(""))

                            .TrueStatements.Add(New CodeAssignStatement( _
                                                New CodePropertyReferenceExpression( _
                                                   New CodeVariableReferenceExpression(cw.Control.Name), _
                                                   "Checked"), _
                                                                           New CodeMethodInvokeExpression( _
                                                         New CodeMethodReferenceExpression( _
                                                            New CodeTypeReferenceExpression(GetType(Boolean)), "Parse"), _
                                                                                    value)))

                            .FalseStatements.Add(New CodeAssignStatement( _
                                                New CodePropertyReferenceExpression( _
                                                   New CodeVariableReferenceExpression(cw.Control.Name), _
                                                   "Checked"), _
                                                                           New CodePrimitiveExpression(False)))
                        End With

                        .Statements.Add(condition)

                    ElseIf cw.Control.GetType Is GetType(ComboBox) Then

                        Dim assignstatement As CodeStatement

                        assignstatement = New CodeAssignStatement( _
                                                      New CodePropertyReferenceExpression( _
                                                         New CodeVariableReferenceExpression(cw.Control.Name), _
                                                         "SelectedValue"), value)

                        ' A DataGrid renders a blank or null value as &nbsp; in a bound cell's
                        ' Text. A nullable dropdown therefore gets no selection, instead of
                        ' being handed a SelectedValue that is not in its list.
                        If cw.DBField.IS_NULLABLE Then
                            Dim nullcondition As New CodeConditionStatement
                            With nullcondition
                                .Condition = New CodeBinaryOperatorExpression(value, _
                                                                                   CodeBinaryOperatorType.ValueEquality, _
                                                                                   New CodePrimitiveExpression("&nbsp;"))

                                .TrueStatements.Add(New CodeAssignStatement( _
                                                  New CodePropertyReferenceExpression( _
                                                     New CodeVariableReferenceExpression(cw.Control.Name), _
                                                     "SelectedIndex"), _
                                     New CodePrimitiveExpression(-1)))

                                .TrueStatements.Add(New CodeAssignStatement( _
                                                  New CodePropertyReferenceExpression( _
                                                     New CodeVariableReferenceExpression(cw.Control.Name), _
                                                     "SelectedIndex"), _
                                     New CodePrimitiveExpression(-1)))

                                .FalseStatements.Add(assignstatement)
                            End With
                            'insert condition in method
                            .Statements.Add(nullcondition)

                        Else
                            .Statements.Add(assignstatement)
                        End If

                        'free memory
                        assignstatement = Nothing

                    ElseIf cw.Control.GetType Is GetType(PictureBox) Then
                        'write image to file
                        .Statements.Add(New CodeVariableDeclarationStatement(GetType(System.IO.FileStream), "fs", _
                                                    New CodeMethodInvokeExpression( _
                                          New CodeMethodReferenceExpression( _
                                                New CodeTypeReferenceExpression(GetType(System.IO.File)), _
                                                "Create"), _
                                          New CodeExpression() {New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                              New CodeTypeReferenceExpression("System.Web.HttpContext.Current.Server"), _
                                              "MapPath"), _
                                            New CodeExpression() {ImageFileName(cw)})})))

                        ' The stored image bytes are copied one at a time into the server file
                        ' that ImageFileName names, and the Image control is then pointed at it.
                        Dim iteration As New CodeIterationStatement

                        With iteration

                            .InitStatement = New CodeVariableDeclarationStatement( _
                                                      GetType(Int32), "i", New CodePrimitiveExpression(0))
                            .IncrementStatement = New CodeAssignStatement( _
                                                     New CodeVariableReferenceExpression("i"), _
                                                     New CodeBinaryOperatorExpression( _
                                                        New CodeVariableReferenceExpression("i"), _
                                                        CodeBinaryOperatorType.Add, _
                                                        New CodePrimitiveExpression(1)))

                            .TestExpression = New CodeBinaryOperatorExpression( _
                                New CodeVariableReferenceExpression("i"), _
                                CodeBinaryOperatorType.LessThan, _
                                New CodePropertyReferenceExpression( _
                                    New CodeCastExpression( _
                                        GetType(Byte()), _
                                        New CodeArrayIndexerExpression( _
                                            New CodeArrayIndexerExpression( _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeArrayIndexerExpression( _
                                                        New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression("ds"), _
                                                            "Tables"), _
                                                        New CodePrimitiveExpression(0)), _
                                                    "Rows"), _
                                                New CodeVariableReferenceExpression("_rowid")), _
                                            New CodePrimitiveExpression(column - 1))), _
                                    "Length"))

                            .Statements.Add( _
                                New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodeVariableReferenceExpression("fs"), _
                                        "WriteByte"), _
                                    New CodeArrayIndexerExpression( _
                                        New CodeCastExpression( _
                                            GetType(Byte()), _
                                            New CodeArrayIndexerExpression( _
                                                New CodeArrayIndexerExpression( _
                                                    New CodePropertyReferenceExpression( _
                                                        New CodeArrayIndexerExpression( _
                                                            New CodePropertyReferenceExpression( _
                                                                New CodeVariableReferenceExpression("ds"), _
                                                                "Tables"), _
                                                            New CodePrimitiveExpression(0)), _
                                                        "Rows"), _
                                                    New CodeVariableReferenceExpression("_rowid")), _
                                                New CodePrimitiveExpression(column - 1))), _
                                        New CodeVariableReferenceExpression("i"))))

                        End With

                        ' add the iteration to the method
                        ' fs is closed in a Finally, even when the copy throws.
                        .Statements.Add(New CodeTryCatchFinallyStatement(New CodeStatement() {iteration}, New CodeCatchClause() {}, _
                                        New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                                           New CodeMethodReferenceExpression( _
                                              New CodeVariableReferenceExpression("fs"), _
                                              "Close")))}))

                        .Statements.Add( _
                                     New CodeAssignStatement( _
                                        New CodePropertyReferenceExpression( _
                                           New CodeVariableReferenceExpression(cw.Control.Name), _
                                           "ImageUrl"), _
                                        ImageFileName(cw)))


                    Else
                        .Statements.Add(New CodeAssignStatement( _
                                                New CodePropertyReferenceExpression( _
                                                   New CodeVariableReferenceExpression(cw.Control.Name), _
                                                   "Text"), _
                                                                            value))
                    End If


                    If Not cw.DBField Is Nothing Then
                        If cw.DBField.PRIMARY_KEY Then
                            If cw.Control.GetType Is GetType(ComboBox) Then
                                .Statements.Add(New CodeAssignStatement( _
                                                    New CodePropertyReferenceExpression( _
                                                       New CodeVariableReferenceExpression(cw.Control.Name), _
                                                       "Enabled"), _
                                                                                   New CodePrimitiveExpression(False)))
                            ElseIf cw.Control.GetType Is GetType(TextBox) Then
                                .Statements.Add(New CodeAssignStatement( _
                                                    New CodePropertyReferenceExpression( _
                                                       New CodeVariableReferenceExpression(cw.Control.Name), _
                                                       "ReadOnly"), _
                                                       New CodePrimitiveExpression(True)))

                            End If

                        End If

                    End If
                End If


            Next

            cw = Nothing

            .Statements.Add(New CodeAssignStatement( _
                       New CodePropertyReferenceExpression( _
                          New CodeVariableReferenceExpression("btnInsert"), _
                          "Enabled"), _
                       New CodePrimitiveExpression(False)))

            .Statements.Add(New CodeAssignStatement( _
                       New CodePropertyReferenceExpression( _
                          New CodeVariableReferenceExpression("btnUpdate"), _
                          "Enabled"), _
                       New CodePrimitiveExpression(True)))

            .Statements.Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                     New CodeVariableReferenceExpression("btnDelete"), _
                     "Enabled"), _
                  New CodePrimitiveExpression(True)))

            .Statements.Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                     New CodeVariableReferenceExpression("btnCancel"), _
                     "Enabled"), _
                  New CodePrimitiveExpression(True)))

            .Statements.Add( _
                New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeThisReferenceExpression(), _
                            "UnLockControls" _
                                    ), _
                        New CodePrimitiveExpression(False)))

        End With

        'add main method to type
        typeDeclaration.Members.Add(method)

    End Function

    ''' <summary>
    ''' The server file that holds a picture's image between PopulateForm and Update, and the
    ''' page-relative URL that shows it: "imagefile", the column name and the session id, so
    ''' each session and column has a file of its own.
    ''' </summary>
    Private Function ImageFileName(ByVal cw As ControlWrapper) As CodeExpression
        ' The name is built in the generated code. The column part is a literal fixed at
        ' generation time, and SessionID is added at run time. Example: for column Photo and
        ' session abc the result is imagefilePhoto_abc, with no extension. MapPath resolves that
        ' relative name against the folder of the current page.
        Return New CodeBinaryOperatorExpression(New CodePrimitiveExpression("imagefile" & cw.DBField.COLUMN_NAME & "_"), _
            CodeBinaryOperatorType.Add, New CodePropertyReferenceExpression(New CodeTypeReferenceExpression("Session"), "SessionID"))
    End Function

    ''' <summary>
    ''' Builds the generated PopulateForm, which loads the record behind a grid row link into the
    ''' inputs. It reads the key values from the grid item named by rowid, finds the full row in _ds
    ''' by those keys, copies each field into its control according to the control type, locks the
    ''' key inputs and switches the buttons to edit mode. It reads dgData.Items and _ds, so
    ''' PopulateList must have bound the grid and filled _ds earlier in the same request. Page_Load
    ''' does this on a GET.
    ''' </summary>
    Private Function method_PopulateForm_Ex(ByRef typeDeclaration As CodeTypeDeclaration)
        'create method
        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            ' The method is named PopulateForm because Page_Load calls it by that name.
            .Name = "PopulateForm"
            'declare _rowid for qs
            .Statements.Add(New CodeVariableDeclarationStatement(GetType(System.Int32), "_rowid"))
            'store value in _rowid
            .Statements.Add(New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("_rowid"), _
                    New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression("System.Int32"), "Parse"), New CodeExpression() {New CodeArrayIndexerExpression( _
                    New CodePropertyReferenceExpression( _
                       New CodeTypeReferenceExpression( _
                          "Request"), _
                       "QueryString"), _
                       New CodePrimitiveExpression("rowid"))})))

            ' _rowid, parsed just above, is the item index on the grid's current page as
            ' BuildHyperLinks wrote it into the link. Int32.Parse throws on text that is not a
            ' number. _criteria collects the key test for DataTable.Select: it starts empty and
            ' each primary key field appends one term.
            .Statements.Add(New CodeVariableDeclarationStatement(GetType(System.String), "_criteria", New CodePrimitiveExpression("")))

            'iterate through controls
            Dim cw As ControlWrapper
            Dim value As CodeExpression
            Dim column As Integer
            Dim icount As Integer = 0
            ' separator exists only in the generator, not in the generated code. The first key
            ' term gets an empty prefix, and each later term gets " and ", because the variable is
            ' set at the end of the loop body.
            Dim separator As String = String.Empty
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then
                    ' Only primary key fields enter the criteria, so the row is found by its key
                    ' values rather than by its position in the grid. With no key field the
                    ' criteria stays empty, Select returns every row, and the first row is used.
                    If cw.DBField.PRIMARY_KEY Then

                        column = cw.DBField.ORDINAL_POSITION_NEW

                        ' Column 1 is the grid's first cell. BuildHyperLinks has replaced its Text
                        ' with an anchor and kept the original text in the param1 attribute, so
                        ' that attribute is read. Every other column is read from the cell's Text.
                        ' ORDINAL_POSITION_NEW is 1-based, so column 3 reads Cells(2).
                        Select Case column

                            Case 1
                                value = New CodeArrayIndexerExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeArrayIndexerExpression( _
                                            New CodePropertyReferenceExpression( _
                                                New CodeArrayIndexerExpression( _
                                                    New CodePropertyReferenceExpression( _
                                                        New CodeVariableReferenceExpression("dgData"), "Items"), _
                                                    New CodeVariableReferenceExpression("_rowid")), _
                                                "Cells"), _
                                            New CodePrimitiveExpression(column - 1)), _
                                        "Attributes"), _
                                    New CodePrimitiveExpression("param1"))

                            Case Else
                                value = New CodePropertyReferenceExpression( _
                                    New CodeArrayIndexerExpression( _
                                        New CodePropertyReferenceExpression( _
                                            New CodeArrayIndexerExpression( _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression("dgData"), "Items"), _
                                                New CodeVariableReferenceExpression("_rowid")), _
                                            "Cells"), _
                                        New CodePrimitiveExpression(column - 1)), _
                                    "Text")

                        End Select

                        ' Each term reads COLUMN='value', with any single quote in the value
                        ' doubled so it stays inside the quoted literal. Example: key OrderID in
                        ' column 1 holding 7 and key Code in column 3 holding O'Neil give the text
                        ' OrderID='7' and Code='O''Neil'.
                        .Statements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("_criteria"), _
                                    New CodeBinaryOperatorExpression( _
                                    New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("_criteria"), _
                                                     CodeBinaryOperatorType.Add, New CodePrimitiveExpression(separator & cw.DBField.COLUMN_NAME & "='")), _
                                                                                    CodeBinaryOperatorType.Add, _
                                                            New CodeBinaryOperatorExpression( _
                                                                New CodeMethodInvokeExpression( _
                                                                    New CodeMethodReferenceExpression(value, "Replace"), _
                                                                    New CodePrimitiveExpression("'"), _
                                                                    New CodePrimitiveExpression("''")), _
                                                                CodeBinaryOperatorType.Add, _
                                                New CodePrimitiveExpression("'")))))
                        separator = " and "

                    End If
                End If
            Next

            ' Select returns the matching rows as an array, and index 0 takes the first. If no row
            ' in _ds matches, indexing the empty array throws. PopulateForm is called outside
            ' Page_Load's try block, so that exception is not written by CatchException there.
            .Statements.Add(New CodeVariableDeclarationStatement(GetType(System.Data.DataRow), "dr", _
        New CodeArrayIndexerExpression( _
           New CodeMethodInvokeExpression( _
              New CodeMethodReferenceExpression( _
                 New CodeArrayIndexerExpression( _
                    New CodePropertyReferenceExpression( _
                       New CodeVariableReferenceExpression( _
                          "_ds"), _
                       "Tables"), _
                    New CodePrimitiveExpression(0)), _
                 "Select"), _
              New CodeVariableReferenceExpression("_criteria")), New CodePrimitiveExpression(0))))

            Dim ic As Integer = 0
            ' The second pass fills every bound control from dr, keys included, so the form shows
            ' the whole stored record rather than only what the grid columns display.
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then

                    ' ORDINAL_POSITION is the field's 1-based position in the _ds row. It is a
                    ' different number from ORDINAL_POSITION_NEW, the position in the grid.
                    ' The image bytes are read from dr by it too. DBNull.ToString gives an
                    ' empty string, so a null bit leaves the check box unchecked, a null
                    ' dropdown value clears the selection and a null text field shows blank.
                    value = New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeArrayIndexerExpression( _
                                       New CodeVariableReferenceExpression("dr"), New CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1)), "ToString"))

                    ' Non-empty text goes through Boolean.Parse, which accepts True or False in
                    ' any letter case and throws on any other text.
                    If cw.Control.GetType Is GetType(CheckBox) Then

                        Dim condition As New CodeConditionStatement

                        With condition

                            .Condition = New CodeBinaryOperatorExpression(value, _
                                                                         CodeBinaryOperatorType.IdentityInequality, _
                                                                         New CodePrimitiveExpression(""))

                            .TrueStatements.Add(New CodeAssignStatement( _
                                                New CodePropertyReferenceExpression( _
                                                   New CodeVariableReferenceExpression(cw.Control.Name), _
                                                   "Checked"), _
                                                                           New CodeMethodInvokeExpression( _
                                                         New CodeMethodReferenceExpression( _
                                                            New CodeTypeReferenceExpression(GetType(Boolean)), "Parse"), _
                                                                                    value)))

                            .FalseStatements.Add(New CodeAssignStatement( _
                                                New CodePropertyReferenceExpression( _
                                                   New CodeVariableReferenceExpression(cw.Control.Name), _
                                                   "Checked"), _
                                                                           New CodePrimitiveExpression(False)))
                        End With

                        .Statements.Add(condition)

                    ElseIf cw.Control.GetType Is GetType(ComboBox) Then

                        ' SelectedValue must match a value already in the list. Page_Load runs the
                        ' Populate_ method of each foreign key drop-down before it calls
                        ' PopulateForm, so the items are there when this assignment runs.
                        Dim assignstatement As CodeStatement

                        assignstatement = New CodeAssignStatement( _
                                                      New CodePropertyReferenceExpression( _
                                                         New CodeVariableReferenceExpression(cw.Control.Name), _
                                                         "SelectedValue"), _
                                                                    value)

                        ' Only a nullable field can give empty text here. For such a field the
                        ' selection is cleared with SelectedIndex -1 instead of assigning an empty
                        ' SelectedValue that no item carries.
                        If cw.DBField.IS_NULLABLE Then
                            Dim nullcondition As New CodeConditionStatement
                            With nullcondition
                                .Condition = New CodeBinaryOperatorExpression(value, _
                                                                                   CodeBinaryOperatorType.ValueEquality, _
                                                                                   New CodePrimitiveExpression(""))

                                .TrueStatements.Add(New CodeAssignStatement( _
                                                  New CodePropertyReferenceExpression( _
                                                     New CodeVariableReferenceExpression(cw.Control.Name), _
                                                     "SelectedIndex"), _
                                     New CodePrimitiveExpression(-1)))

                                .TrueStatements.Add(New CodeAssignStatement( _
                                                  New CodePropertyReferenceExpression( _
                                                     New CodeVariableReferenceExpression(cw.Control.Name), _
                                                     "SelectedIndex"), _
                                     New CodePrimitiveExpression(-1)))

                                .FalseStatements.Add(assignstatement)
                            End With
                            'insert condition in method
                            .Statements.Add(nullcondition)

                        Else
                            .Statements.Add(assignstatement)
                        End If

                        'free memory
                        assignstatement = Nothing

                    ElseIf cw.Control.GetType Is GetType(PictureBox) Then
                        ' A null image clears the picture and deletes its file, so Update cannot
                        ' read another row's image back. Otherwise the image is written to its
                        ' file, with fs local to that Else block.
                        Dim imagecondition As New CodeConditionStatement(New CodeBinaryOperatorExpression( _
                            New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), New CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1)), _
                            CodeBinaryOperatorType.IdentityEquality, New CodePropertyReferenceExpression(New CodeTypeReferenceExpression(GetType(System.DBNull)), "Value")), _
                            New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(cw.Control.Name), "ImageUrl"), New CodePrimitiveExpression("")), _
                            New CodeExpressionStatement(New CodeMethodInvokeExpression(New CodeTypeReferenceExpression(GetType(System.IO.File)), "Delete", _
                                New CodeMethodInvokeExpression(New CodeTypeReferenceExpression("System.Web.HttpContext.Current.Server"), "MapPath", ImageFileName(cw)))))
                        ' The condition is added to the method before its False branch is filled.
                        ' The statements added below still appear in the output, because CodeDom
                        ' writes this same object when the code is generated.
                        .Statements.Add(imagecondition)
                        'write image to file
                        imagecondition.FalseStatements.Add(New CodeVariableDeclarationStatement(GetType(System.IO.FileStream), "fs", _
                                                    New CodeMethodInvokeExpression( _
                                          New CodeMethodReferenceExpression( _
                                                New CodeTypeReferenceExpression(GetType(System.IO.File)), _
                                                "Create"), _
                                          New CodeExpression() {New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                              New CodeTypeReferenceExpression("System.Web.HttpContext.Current.Server"), _
                                              "MapPath"), _
                                            New CodeExpression() {ImageFileName(cw)})})))

                        ' The loop writes one byte per step. i runs from 0 to the array length
                        ' minus 1, and the dr value is cast to a byte array again on every step,
                        ' both in the test and in the write.
                        Dim iteration As New CodeIterationStatement

                        With iteration

                            .InitStatement = New CodeVariableDeclarationStatement( _
                                                      GetType(Int32), "i", New CodePrimitiveExpression(0))
                            .IncrementStatement = New CodeAssignStatement( _
                                                     New CodeVariableReferenceExpression("i"), _
                                                     New CodeBinaryOperatorExpression( _
                                                        New CodeVariableReferenceExpression("i"), _
                                                        CodeBinaryOperatorType.Add, _
                                                        New CodePrimitiveExpression(1)))

                            ' The bytes come from dr, the row found by its key, so paging and
                            ' sorting of the grid do not change which record's image is read.
                            .TestExpression = New CodeBinaryOperatorExpression( _
                                New CodeVariableReferenceExpression("i"), _
                                CodeBinaryOperatorType.LessThan, _
                                New CodePropertyReferenceExpression( _
                                    New CodeCastExpression( _
                                        GetType(Byte()), _
                                        New CodeArrayIndexerExpression( _
                                            New CodeVariableReferenceExpression("dr"), _
                                            New CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1))), _
                                    "Length"))

                            .Statements.Add( _
                                New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodeVariableReferenceExpression("fs"), _
                                        "WriteByte"), _
                                    New CodeArrayIndexerExpression( _
                                        New CodeCastExpression( _
                                            GetType(Byte()), _
                                            New CodeArrayIndexerExpression( _
                                                New CodeVariableReferenceExpression("dr"), _
                                                New CodePrimitiveExpression(cw.DBField.ORDINAL_POSITION - 1))), _
                                        New CodeVariableReferenceExpression("i"))))

                        End With

                        ' add the iteration to the method
                        ' fs is closed in a Finally, even when the copy throws.
                        imagecondition.FalseStatements.Add(New CodeTryCatchFinallyStatement(New CodeStatement() {iteration}, New CodeCatchClause() {}, _
                                        New CodeStatement() {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                                           New CodeMethodReferenceExpression( _
                                              New CodeVariableReferenceExpression("fs"), _
                                              "Close")))}))

                        ' ImageUrl gets the same relative name that MapPath resolved for the file,
                        ' so the browser requests the file that was just written.
                        imagecondition.FalseStatements.Add( _
                                     New CodeAssignStatement( _
                                        New CodePropertyReferenceExpression( _
                                           New CodeVariableReferenceExpression(cw.Control.Name), _
                                           "ImageUrl"), _
                                        ImageFileName(cw)))


                    Else
                        ' Every other control type, text boxes included, gets the field's text. A
                        ' DateTime shows in its ToString form, which the date check in IsValidForm
                        ' later parses back when the record is saved.
                        .Statements.Add(New CodeAssignStatement( _
                                                New CodePropertyReferenceExpression( _
                                                   New CodeVariableReferenceExpression(cw.Control.Name), _
                                                   "Text"), value))
                    End If


                    ' Key inputs are locked after loading: a key drop-down is disabled and a key
                    ' text box is made read-only. btnDelete_Click copies only the key fields from
                    ' these controls. RefreshForm unlocks them again for a new entry.
                    If Not cw.DBField Is Nothing Then
                        If cw.DBField.PRIMARY_KEY Then
                            If cw.Control.GetType Is GetType(ComboBox) Then
                                .Statements.Add(New CodeAssignStatement( _
                                                    New CodePropertyReferenceExpression( _
                                                       New CodeVariableReferenceExpression(cw.Control.Name), _
                                                       "Enabled"), _
                                                                                   New CodePrimitiveExpression(False)))
                            ElseIf cw.Control.GetType Is GetType(TextBox) Then
                                .Statements.Add(New CodeAssignStatement( _
                                                    New CodePropertyReferenceExpression( _
                                                       New CodeVariableReferenceExpression(cw.Control.Name), _
                                                       "ReadOnly"), _
                                                       New CodePrimitiveExpression(True)))

                            End If

                        End If

                    End If


                End If
            Next

            cw = Nothing

            ' The buttons switch to the loaded-record state: Insert off, and Update, Delete and
            ' Cancel on. btnCancel_Click and RefreshForm's callers switch them back.
            .Statements.Add(New CodeAssignStatement( _
                       New CodePropertyReferenceExpression( _
                          New CodeVariableReferenceExpression("btnInsert"), _
                          "Enabled"), _
                       New CodePrimitiveExpression(False)))

            .Statements.Add(New CodeAssignStatement( _
                       New CodePropertyReferenceExpression( _
                          New CodeVariableReferenceExpression("btnUpdate"), _
                          "Enabled"), _
                       New CodePrimitiveExpression(True)))

            .Statements.Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                     New CodeVariableReferenceExpression("btnDelete"), _
                     "Enabled"), _
                  New CodePrimitiveExpression(True)))

            .Statements.Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                     New CodeVariableReferenceExpression("btnCancel"), _
                     "Enabled"), _
                  New CodePrimitiveExpression(True)))

            ' UnLockControls(False) disables the non-key inputs as well. The record stays
            ' read-only until btnUpdate_Click runs while the button text is Edit.
            .Statements.Add( _
                New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeThisReferenceExpression(), _
                            "UnLockControls" _
                                    ), _
                        New CodePrimitiveExpression(False)))

        End With

        typeDeclaration.Members.Add(method)

    End Function

    ''' <summary>
    ''' Builds btnInsert_Click. It validates the form, copies each input into the property of a new
    ''' data access object, calls Insert, then reloads the grid, returns the buttons to the
    ''' new-entry state and clears the form. Identity fields and fields with an empty COLUMN_NAME
    ''' are not set. Any exception inside the try block is written to the response with its message,
    ''' and the finally block sets the object variable to Nothing.
    ''' </summary>
    Private Function method_insert(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim method As CodeMemberMethod
        Dim obj_name As String
        method = New CodeMemberMethod
        With method
            .Name = "btnInsert_Click"

            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            obj_name = "obj_" & Me.CommonProperty.DALClassName

            'call sp
            .Statements.Add( _
                New CodeConditionStatement( _
                    New CodeBinaryOperatorExpression( _
                        New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                    New CodeThisReferenceExpression(), _
                                     "IsValidForm")), _
                                    CodeBinaryOperatorType.ValueEquality, _
                                    New CodePrimitiveExpression(False)), New CodeStatement() _
                                    {New CodeMethodReturnStatement()}))

            ' IsValidForm runs first, and the handler returns when it gives False, so no object is
            ' built for rejected input. IsValidForm also fills empty numeric text boxes with
            ' defaults before the Parse calls generated below.
            .Statements.Add(New CodeVariableDeclarationStatement(Me.CommonProperty.DALClassName, obj_name, _
                    New CodeObjectCreateExpression(New CodeTypeReference(Me.CommonProperty.DALClassName))))

            Dim cw As ControlWrapper
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then

                    ' In Visual Basic, a string compared with Nothing is compared with the empty
                    ' string, so this skips fields with no column name. Identity fields are
                    ' skipped as well, matching the read-only markup AddProperties writes for
                    ' them.
                    If cw.DBField.COLUMN_NAME <> Nothing AndAlso Not cw.DBField.IS_IDENTITY Then
                        Dim column As CodePropertyReferenceExpression

                        ' The property is named exactly as the column, so the data access class
                        ' must expose one property for each bound column name used here.
                        column = New CodePropertyReferenceExpression( _
                                New CodeVariableReferenceExpression(obj_name), _
                                                cw.DBField.COLUMN_NAME)

                        If cw.Control.GetType Is GetType(PictureBox) Then

                            ' When a file was chosen (Value is not empty), the whole upload is
                            ' read into one array sized by PostedFile.ContentLength, local to
                            ' that Else block, and that array is assigned to the column's property.
                            Dim filecondition As New CodeConditionStatement(New CodeBinaryOperatorExpression( _
                                New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("file" & cw.DBField.COLUMN_NAME), "Value"), _
                                CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression("")))
                            ' With no file chosen, the property is left unset for the insert.
                            .Statements.Add(filecondition)
                            filecondition.FalseStatements.Add(New CodeVariableDeclarationStatement( _
                                    GetType(Byte()), "arrImage", _
                                    New CodeArrayCreateExpression( _
                                       GetType(Byte()), New CodePropertyReferenceExpression( _
                                                        New CodePropertyReferenceExpression( _
                                                           New CodeVariableReferenceExpression("file" & cw.DBField.COLUMN_NAME), "PostedFile"), "ContentLength"))))


                            filecondition.FalseStatements.Add(New CodeMethodInvokeExpression( _
                                        New CodeMethodReferenceExpression( _
                                            New CodePropertyReferenceExpression( _
                                                New CodePropertyReferenceExpression( _
                                                   New CodeVariableReferenceExpression("file" & cw.DBField.COLUMN_NAME), "PostedFile"), "InputStream"), _
                                                            "Read"), _
                                                                New CodeVariableReferenceExpression("arrImage"), _
                                                                New CodePrimitiveExpression(0), _
                                                                New CodeCastExpression(GetType(Integer), _
                                                                         New CodePropertyReferenceExpression( _
                                                                         New CodePropertyReferenceExpression( _
                                                                            New CodeVariableReferenceExpression("file" & cw.DBField.COLUMN_NAME), "PostedFile"), "ContentLength"))))

                            filecondition.FalseStatements.Add(New CodeAssignStatement(column, _
                                            New CodeVariableReferenceExpression("arrImage")))


                        ElseIf cw.Control.GetType Is GetType(CheckBox) Then

                            ' A check box column gets the Boolean Checked value with no
                            ' conversion.
                            .Statements.Add(New CodeAssignStatement(column, _
                                                        New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression(cw.Control.Name), "Checked")))
                        ElseIf cw.Control.GetType Is GetType(ComboBox) Then

                            ' SelectedValue is text. A field of any other type is converted with
                            ' its CLR type's Parse; for an integer key, for example, the generated
                            ' call is Int32.Parse on the selected value.
                            Dim valuestr As New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodePropertyReferenceExpression( _
                                            New CodeVariableReferenceExpression(cw.Control.Name), "SelectedValue"), "ToString"))

                            Dim assignstatement As CodeStatement

                            If cw.DBField.CLRType Is GetType(String) Then
                                assignstatement = New CodeAssignStatement(column, valuestr)
                            Else
                                assignstatement = New CodeAssignStatement(column, New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                                      New CodeTypeReferenceExpression(cw.DBField.CLRType), _
                                                                      "Parse"), New CodeExpression() { _
                                                                  valuestr}))

                            End If

                            ' For a nullable field the property is set only when a value is
                            ' selected, so an empty selection leaves the property unset.
                            If cw.DBField.IS_NULLABLE Then
                                Dim nullcondition As New CodeConditionStatement
                                With nullcondition
                                    .Condition = New CodeBinaryOperatorExpression( _
                                        New CodePropertyReferenceExpression( _
                                            New CodeVariableReferenceExpression(cw.Control.Name), "SelectedValue"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(""))

                                    .TrueStatements.Add(assignstatement)
                                End With
                                'insert condition in method
                                .Statements.Add(nullcondition)
                            Else
                                .Statements.Add(assignstatement)
                            End If

                            'free memory
                            assignstatement = Nothing

                        ElseIf cw.Control.GetType Is GetType(TextBox) Then

                            ' The branch is picked by CLR type name. Guid, String and DateTime
                            ' each get their own handling, and every other type is parsed from
                            ' Text.
                            Select Case cw.DBField.CLRType.Name

                                Case GetType(System.Guid).Name

                                    ' A Guid column gets a new Guid.NewGuid, and the text box is
                                    ' ignored. That box is written read-only by AddProperties, and
                                    ' UnLockControls never enables it. btnUpdate_Click instead
                                    ' reads it back with New Guid(Text).
                                    .Statements.Add(New CodeAssignStatement(column, _
                                        New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                                New CodeTypeReferenceExpression("System.Guid"), _
                                                "NewGuid"))))

                                Case GetType(String).Name

                                    .Statements.Add(New CodeAssignStatement(column, _
                                        New CodePropertyReferenceExpression( _
                                            New CodeVariableReferenceExpression( _
                                                cw.Control.Name), "Text")))

                                Case GetType(DateTime).Name

                                    ' An empty date text leaves the property unset, so a blank
                                    ' date is accepted. A non-empty date has already passed
                                    ' IsValidForm's date Parse test.
                                    Dim datecondition As New CodeConditionStatement

                                    With datecondition

                                        .Condition = New CodeBinaryOperatorExpression( _
                                           New CodePropertyReferenceExpression( _
                                               New CodeVariableReferenceExpression( _
                                                   cw.Control.Name), "Text"), CodeBinaryOperatorType.IdentityInequality, _
                                                   New CodePrimitiveExpression(""))

                                        .TrueStatements.Add(New CodeAssignStatement(column, _
                                                                    New CodeMethodInvokeExpression( _
                                                                        New CodeMethodReferenceExpression( _
                                                                            New CodeTypeReferenceExpression(cw.DBField.CLRType), _
                                                                            "Parse"), New CodeExpression() { _
                                                                                 New CodePropertyReferenceExpression( _
                                                                                    New CodeVariableReferenceExpression( _
                                                                                        cw.Control.Name), "Text") _
                                                                                    })))
                                    End With
                                    'insert condition in method
                                    .Statements.Add(datecondition)

                                Case Else
                                    ' Other types rely on IsValidForm. Its third pass puts a
                                    ' default text into an empty numeric box, and its fourth pass
                                    ' returns False for text that Parse rejects, so this Parse
                                    ' sees text that was already parsed once.
                                    .Statements.Add(New CodeAssignStatement(column, _
                                        New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                                New CodeTypeReferenceExpression(cw.DBField.CLRType), _
                                                "Parse"), New CodeExpression() { _
                                                    New CodePropertyReferenceExpression( _
                                                       New CodeVariableReferenceExpression( _
                                                           cw.Control.Name), "Text")})))

                            End Select

                        End If

                    End If

                End If


            Next
            ' The Insert call and the steps after it share one try block. A failed insert
            ' therefore skips the reload and the reset, and the form keeps what the user typed.
            Dim tc As New CodeTryCatchFinallyStatement()

            With tc
                .TryStatements.Add( _
                    New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeVariableReferenceExpression(obj_name), _
                                            "Insert"), _
                        New CodeExpression() {}))

                ' PopulateList runs again so the grid, ds, _ds and Session("data") include the new
                ' row before the links are rebuilt.
                .TryStatements.Add( _
                    New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                                            New CodeThisReferenceExpression(), _
                                            "PopulateList"), _
                        New CodeExpression() {}))


                .TryStatements.Add(New CodeAssignStatement( _
                                  New CodePropertyReferenceExpression( _
                                     New CodeVariableReferenceExpression("btnInsert"), _
                                     "Enabled"), _
                                  New CodePrimitiveExpression(True)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnUpdate"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnDelete"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnCancel"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))

                ' RefreshForm clears the inputs, unlocks them and sets btnUpdate's text back to
                ' Edit.
                .TryStatements.Add( _
                    New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeThisReferenceExpression(), _
                            "RefreshForm")))

            End With

            ' The catch writes ex.Message to the response. The finally clause added next clears
            ' the object variable whether or not Insert threw.
            CatchException(tc, "ex", GetType(Exception))

            tc.FinallyStatements.Add(New CodeAssignStatement( _
                                   New CodeVariableReferenceExpression(obj_name), _
                                   New CodePrimitiveExpression(Nothing)))

            .Statements.Add(tc)

        End With

        'add main method to type
        typeDeclaration.Members.Add(method)

    End Function

    ''' <summary>
    ''' Builds btnUpdate_Click, which needs two clicks. While btnUpdate reads Edit, a click only
    ''' unlocks the inputs and relabels the button Update. The next click validates, copies every
    ''' bound control into a new data access object, calls Update and resets the form as
    ''' btnInsert_Click does. Unlike the insert handler, it skips neither identity fields nor empty
    ''' column names, and it reads a Guid key from the text box instead of generating one.
    ''' </summary>
    Private Function method_update(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim method As CodeMemberMethod
        Dim obj_name As String
        method = New CodeMemberMethod
        With method
            .Name = "btnUpdate_Click"

            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))


            obj_name = "obj_" & Me.CommonProperty.DALClassName

            'toggle for edit mode
            .Statements.Add( _
                New CodeConditionStatement( _
                    New CodeBinaryOperatorExpression( _
                        New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression( _
                                "btnUpdate"), "Text"), _
                        CodeBinaryOperatorType.ValueEquality, _
                        New CodePrimitiveExpression("Edit")), New CodeStatement() _
                        {New CodeExpressionStatement(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                New CodeThisReferenceExpression(), _
                                "UnLockControls"), _
                                                New CodePrimitiveExpression(True))), New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                               New CodeVariableReferenceExpression("btnUpdate"), "Text"), _
                                               New CodePrimitiveExpression("Update")), New CodeMethodReturnStatement()}))

            ' Validation comes after the Edit check, so the unlocking click never writes
            ' validation messages.
            .Statements.Add( _
                New CodeConditionStatement( _
                    New CodeBinaryOperatorExpression( _
                        New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                    New CodeThisReferenceExpression(), _
                                     "IsValidForm")), _
                                    CodeBinaryOperatorType.ValueEquality, _
                                    New CodePrimitiveExpression(False)), New CodeStatement() _
                                    {New CodeMethodReturnStatement()}))

            .Statements.Add(New CodeVariableDeclarationStatement(Me.CommonProperty.DALClassName, obj_name, _
                    New CodeObjectCreateExpression(New CodeTypeReference(Me.CommonProperty.DALClassName))))

            Dim cw As ControlWrapper
            ' Every bound field is set here, keys included, so the data access object receives the
            ' whole record shown on the form.
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then

                    Dim column As CodePropertyReferenceExpression

                    column = New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression(obj_name), _
                                            cw.DBField.COLUMN_NAME)

                    If cw.Control.GetType Is GetType(PictureBox) Then

                        Dim imagecondition As New CodeConditionStatement
                        With imagecondition
                            ' When no new file was chosen, the file input's Value is empty.
                            ' The bytes are then read back from the server file that
                            ' ImageFileName names, which PopulateForm wrote for this row, so the stored image is
                            ' sent again unchanged. Otherwise the uploaded bytes replace it.
                            .Condition = New CodeBinaryOperatorExpression( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("file" & cw.DBField.COLUMN_NAME), "Value"), CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(""))

                            ' File.Open with OpenOrCreate creates an empty file when none exists,
                            ' as after PopulateForm deleted it for a null image. Its Length is
                            ' then 0, and the property gets an empty array. The mode is written as
                            ' the text System.IO.FileMode.OpenOrCreate, built from Enum.GetName.
                            .TrueStatements.Add( _
                                New CodeVariableDeclarationStatement( _
                                         GetType(System.IO.FileStream), "fs", New CodeMethodInvokeExpression( _
                                          New CodeMethodReferenceExpression( _
                                                New CodeTypeReferenceExpression(GetType(System.IO.File)), "Open"), _
                                          New CodeExpression() {New CodeMethodInvokeExpression( _
                                            New CodeMethodReferenceExpression( _
                                              New CodeTypeReferenceExpression("System.Web.HttpContext.Current.Server"), _
                                              "MapPath"), _
                                            New CodeExpression() {ImageFileName(cw)}), _
                                            New CodeVariableReferenceExpression("System.IO.FileMode." & System.Enum.GetName(GetType(System.IO.FileMode), FileMode.OpenOrCreate))})))


                            ' arrImage is sized from the file's Length, and a single Read call
                            ' fills it, with that Length cast to Integer. fs is closed after the
                            ' assignment.
                            .TrueStatements.Add( _
                                New CodeVariableDeclarationStatement( _
                                    GetType(Byte()), _
                                    "arrImage", _
                                    New CodeArrayCreateExpression( _
                                       GetType(Byte()), _
                                       New CodePropertyReferenceExpression( _
                                          New CodeVariableReferenceExpression("fs"), _
                                          "Length"))))
                            .TrueStatements.Add( _
                                New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                       New CodeVariableReferenceExpression("fs"), _
                                       "Read"), _
                                    New CodeVariableReferenceExpression( _
                                       "arrImage"), _
                                    New CodePrimitiveExpression(0), _
                                    New CodeCastExpression( _
                                       GetType(Integer), _
                                       New CodePropertyReferenceExpression( _
                                          New CodeVariableReferenceExpression( _
                                             "fs"), _
                                          "Length"))))

                            .TrueStatements.Add(New CodeAssignStatement(column, _
                                            New CodeVariableReferenceExpression("arrImage")))
                            .TrueStatements.Add( _
                                New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                       New CodeVariableReferenceExpression( _
                                          "fs"), _
                                       "Close")))

                            '===================================================================================================
                            .FalseStatements.Add( _
                                New CodeVariableDeclarationStatement( _
                                    GetType(Byte()), _
                                    "arrImage", _
                                    New CodeArrayCreateExpression( _
                                       GetType(Byte()), _
                                       New CodePropertyReferenceExpression( _
                                          New CodePropertyReferenceExpression( _
                                             New CodeVariableReferenceExpression("file" & cw.DBField.COLUMN_NAME), _
                                             "PostedFile"), _
                                          "ContentLength"))))
                            ' With a file chosen, the posted bytes replace the stored image. They
                            ' are read into one array sized by ContentLength, as btnInsert_Click
                            ' does.
                            .FalseStatements.Add( _
                                New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodePropertyReferenceExpression( _
                                            New CodePropertyReferenceExpression( _
                                               New CodeVariableReferenceExpression("file" & cw.DBField.COLUMN_NAME), "PostedFile"), _
                                       "InputStream"), _
                                       "Read"), _
                                    New CodeVariableReferenceExpression( _
                                       "arrImage"), _
                                    New CodePrimitiveExpression(0), _
                                    New CodeCastExpression( _
                                       GetType(Integer), _
                                       New CodePropertyReferenceExpression( _
                                          New CodePropertyReferenceExpression( _
                                             New CodeVariableReferenceExpression( _
                                                "file" & cw.DBField.COLUMN_NAME), _
                                             "PostedFile"), _
                                          "ContentLength"))))


                            .FalseStatements.Add(New CodeAssignStatement(column, _
                                            New CodeVariableReferenceExpression("arrImage")))
                        End With
                        'insert condition in method
                        .Statements.Add(imagecondition)


                    ElseIf cw.Control.GetType Is GetType(CheckBox) Then

                        .Statements.Add(New CodeAssignStatement(column, _
                                                    New CodePropertyReferenceExpression( _
                                                        New CodeVariableReferenceExpression(cw.Control.Name), "Checked")))
                    ElseIf cw.Control.GetType Is GetType(ComboBox) Then

                        Dim valuestr As New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression(cw.Control.Name), "SelectedValue"), "ToString"))

                        Dim assignstatement As CodeStatement
                        If cw.DBField.CLRType Is GetType(String) Then
                            assignstatement = New CodeAssignStatement(column, valuestr)
                        Else
                            assignstatement = New CodeAssignStatement(column, New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                                  New CodeTypeReferenceExpression(cw.DBField.CLRType), _
                                                                  "Parse"), New CodeExpression() { _
                                                              valuestr}))

                        End If

                        ' As in the insert handler, an empty selection leaves a nullable property
                        ' unset.
                        If cw.DBField.IS_NULLABLE Then
                            Dim nullcondition As New CodeConditionStatement
                            With nullcondition
                                .Condition = New CodeBinaryOperatorExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression(cw.Control.Name), "SelectedValue"), CodeBinaryOperatorType.IdentityInequality, New CodePrimitiveExpression(""))

                                .TrueStatements.Add(assignstatement)
                            End With
                            'insert condition in method
                            .Statements.Add(nullcondition)
                        Else
                            .Statements.Add(assignstatement)
                        End If

                        'free memory
                        assignstatement = Nothing

                    ElseIf cw.Control.GetType Is GetType(TextBox) Then

                        Select Case cw.DBField.CLRType.Name

                            Case GetType(System.Guid).Name

                                ' The Guid key is rebuilt from the read-only text box with New
                                ' Guid(Text), so the record keeps the key PopulateForm showed. The
                                ' constructor throws for text that is not in a Guid format.
                                .Statements.Add(New CodeAssignStatement(column, _
                                    New CodeObjectCreateExpression( _
                                        GetType(System.Guid), New CodePropertyReferenceExpression( _
                                           New CodeVariableReferenceExpression( _
                                               cw.Control.Name), "Text"))))

                            Case GetType(String).Name

                                .Statements.Add(New CodeAssignStatement(column, _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression( _
                                            cw.Control.Name), "Text")))

                            Case GetType(DateTime).Name

                                Dim datecondition As New CodeConditionStatement

                                With datecondition

                                    .Condition = New CodeBinaryOperatorExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression( _
                                            cw.Control.Name), "Text"), CodeBinaryOperatorType.IdentityInequality, _
                                            New CodePrimitiveExpression(""))


                                    .TrueStatements.Add(New CodeAssignStatement(column, _
                                                                    New CodeMethodInvokeExpression( _
                                                                        New CodeMethodReferenceExpression( _
                                                                            New CodeTypeReferenceExpression(cw.DBField.CLRType), "Parse"), New CodeExpression() { _
                                                                                    New CodePropertyReferenceExpression( _
                                                                                New CodeVariableReferenceExpression( _
                                                                                    cw.Control.Name), "Text")})))
                                End With
                                'insert condition in method
                                .Statements.Add(datecondition)

                            Case Else
                                .Statements.Add(New CodeAssignStatement(column, _
                                    New CodeMethodInvokeExpression( _
                                        New CodeMethodReferenceExpression( _
                                            New CodeTypeReferenceExpression(cw.DBField.CLRType), _
                                            "Parse"), New CodeExpression() { _
                                                New CodePropertyReferenceExpression( _
                                                   New CodeVariableReferenceExpression( _
                                                       cw.Control.Name), "Text")})))

                        End Select


                    End If
                End If
            Next

            ' Update and the steps after it share one try block, as in btnInsert_Click. On success
            ' the grid is reloaded, the buttons return to the new-entry state and RefreshForm
            ' clears the form. On failure only the message is written.
            Dim tc As New CodeTryCatchFinallyStatement()

            With tc
                .TryStatements.Add( _
                    New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeVariableReferenceExpression(obj_name), _
                                            "Update"), _
                        New CodeExpression() {}))


                .TryStatements.Add( _
                    New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                                            New CodeThisReferenceExpression(), _
                                            "PopulateList"), _
                        New CodeExpression() {}))

                .TryStatements.Add(New CodeAssignStatement( _
                                       New CodePropertyReferenceExpression( _
                                          New CodeVariableReferenceExpression("btnInsert"), _
                                          "Enabled"), _
                                       New CodePrimitiveExpression(True)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnUpdate"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnDelete"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnCancel"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))


                .TryStatements.Add( _
                New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeThisReferenceExpression(), _
                            "RefreshForm")))


            End With

            CatchException(tc, "ex", GetType(Exception))

            tc.FinallyStatements.Add(New CodeAssignStatement( _
                                   New CodeVariableReferenceExpression(obj_name), _
                                   New CodePrimitiveExpression(Nothing)))

            .Statements.Add(tc)

        End With

        'add main method to type
        typeDeclaration.Members.Add(method)

    End Function

    ''' <summary>
    ''' Builds btnDelete_Click. It sets only the primary key properties of a new data access object
    ''' from the key inputs and calls Delete, then reloads the grid and resets the form. It does not
    ''' call IsValidForm; the key inputs hold what PopulateForm loaded into them.
    ''' </summary>
    Private Function method_delete(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim value As CodeExpression
        Dim method As CodeMemberMethod
        Dim obj_name As String
        method = New CodeMemberMethod
        With method
            .Name = "btnDelete_Click"


            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

            obj_name = "obj_" & Me.CommonProperty.DALClassName.Replace(" ", "")
            'call sp
            .Statements.Add(New CodeVariableDeclarationStatement(Me.CommonProperty.DALClassName, obj_name, _
                  New CodeObjectCreateExpression(New CodeTypeReference(Me.CommonProperty.DALClassName))))

            Dim cw As ControlWrapper
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing AndAlso cw.DBField.PRIMARY_KEY Then

                    'create call based on field name
                    Dim column As CodePropertyReferenceExpression

                    column = New CodePropertyReferenceExpression( _
                                New CodeVariableReferenceExpression(obj_name), _
                                                cw.DBField.COLUMN_NAME)

                    ' The control type picks the expression that reads the key: Checked for a
                    ' check box, Text for a text box, SelectedValue.ToString for a drop-down. The
                    ' names compared are those of the Windows Forms types, which ToWebControl
                    ' leaves unchanged.
                    Select Case cw.Control.GetType.Name

                        Case GetType(CheckBox).Name

                            value = New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression(cw.Control.Name), "Checked")

                        Case GetType(TextBox).Name

                            value = New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression(cw.Control.Name), "Text")

                        Case GetType(ComboBox).Name

                            value = New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression(cw.Control.Name), "SelectedValue"), "ToString"))

                    End Select


                    ' The field's CLR type decides the conversion. String and Boolean values are
                    ' assigned as read, a Guid is built with New Guid, a DateTime is parsed only
                    ' when its text is not empty, and any other type goes through Parse. Example:
                    ' an Int32 key shown as 42 becomes Int32.Parse of "42".
                    Select Case cw.DBField.CLRType.Name

                        Case GetType(String).Name, GetType(Boolean).Name
                            .Statements.Add(New CodeAssignStatement(column, value))

                        Case GetType(System.Guid).Name

                            .Statements.Add(New CodeAssignStatement(column, _
                                New CodeObjectCreateExpression( _
                                    GetType(System.Guid), _
                                        value)))

                        Case GetType(DateTime).Name

                            Dim datecondition As New CodeConditionStatement

                            With datecondition

                                .Condition = New CodeBinaryOperatorExpression(value, CodeBinaryOperatorType.IdentityInequality, _
                                New CodePrimitiveExpression(""))
                                .TrueStatements.Add(New CodeAssignStatement(column, _
                                                                New CodeMethodInvokeExpression( _
                                                                    New CodeMethodReferenceExpression( _
                                                                        New CodeTypeReferenceExpression(cw.DBField.CLRType), "Parse"), New CodeExpression() { _
                                                                            value})))
                            End With
                            'insert condition in method
                            .Statements.Add(datecondition)

                        Case Else

                            .Statements.Add(New CodeAssignStatement(column, _
                                New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodeTypeReferenceExpression(cw.DBField.CLRType), _
                                        "Parse"), New CodeExpression() {value})))


                    End Select

                End If
            Next

            ' Delete and the reload steps share the try block. The catch writes the message, and
            ' the finally clears the object variable.
            Dim tc As New CodeTryCatchFinallyStatement()

            With tc
                .TryStatements.Add( _
                    New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeVariableReferenceExpression(obj_name), _
                                            "Delete")))

                .TryStatements.Add( _
                    New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                                            New CodeThisReferenceExpression(), _
                                            "PopulateList")))


                .TryStatements.Add(New CodeAssignStatement( _
                                                  New CodePropertyReferenceExpression( _
                                                     New CodeVariableReferenceExpression("btnInsert"), _
                                                     "Enabled"), _
                                                  New CodePrimitiveExpression(True)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnUpdate"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnDelete"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))

                .TryStatements.Add(New CodeAssignStatement( _
                      New CodePropertyReferenceExpression( _
                         New CodeVariableReferenceExpression("btnCancel"), _
                         "Enabled"), _
                      New CodePrimitiveExpression(False)))


                .TryStatements.Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                                    New CodeThisReferenceExpression(), _
                                                    "RefreshForm")))


            End With

            CatchException(tc, "ex", GetType(Exception))

            tc.FinallyStatements.Add(New CodeAssignStatement( _
                                   New CodeVariableReferenceExpression(obj_name), _
                                   New CodePrimitiveExpression(Nothing)))

            .Statements.Add(tc)

        End With


        'add main method to type
        typeDeclaration.Members.Add(method)

    End Function

    ''' <summary>
    ''' Builds RefreshForm, which clears every bound input for a new entry. A dropdown goes back
    ''' to its first item, an image loses its URL, a check box is cleared, and everything else
    ''' gets empty Text.
    ''' </summary>
    Private Function method_refresh(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim method As CodeMemberMethod
        Dim obj_name As String
        method = New CodeMemberMethod
        With method
            .Name = "RefreshForm"

            obj_name = "obj_" & Me.CommonProperty.DALClassName

            Dim cw As ControlWrapper
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then
                    ' Fields with an empty column name are left as they are.
                    If Not cw.DBField.COLUMN_NAME = Nothing Then
                        ' SelectedIndex 0 selects the list's first item, so a reset drop-down
                        ' always shows a value rather than an empty selection.
                        If cw.Control.GetType Is GetType(ComboBox) Then
                            .Statements.Add(New CodeAssignStatement( _
                                             New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression( _
                                                    cw.Control.Name), "SelectedIndex"), _
                                            New CodePrimitiveExpression(0)))

                        ElseIf cw.Control.GetType Is GetType(PictureBox) Then
                            ' Only the URL is cleared. The server image file written by
                            ' PopulateForm is left in place.
                            .Statements.Add(New CodeAssignStatement( _
                                             New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression( _
                                                    cw.Control.Name), "ImageUrl"), _
                                            New CodePrimitiveExpression("")))
                        ElseIf cw.Control.GetType Is GetType(CheckBox) Then
                            .Statements.Add(New CodeAssignStatement( _
                                             New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression( _
                                                    cw.Control.Name), "Checked"), _
                                            New CodePrimitiveExpression(False)))
                        Else
                            .Statements.Add(New CodeAssignStatement( _
                                    New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression( _
                                                    cw.Control.Name), "Text"), _
                                    New CodePrimitiveExpression("")))
                        End If
                    End If
                End If

                If Not cw.DBField Is Nothing Then
                    ' Key inputs are unlocked again for a new entry, except Guid keys, which
                    ' btnInsert_Click fills with NewGuid, and identity keys, which btnInsert_Click
                    ' skips. Those stay locked as PopulateForm and the markup left them.
                    If cw.DBField.PRIMARY_KEY Then
                        If Not cw.DBField.CLRType Is GetType(System.Guid) AndAlso Not cw.DBField.IS_IDENTITY Then
                            If cw.Control.GetType Is GetType(ComboBox) Then
                                .Statements.Add(New CodeAssignStatement( _
                                                       New CodePropertyReferenceExpression( _
                                                          New CodeVariableReferenceExpression(cw.Control.Name), _
                                                          "Enabled"), _
                                                                          New CodePrimitiveExpression(True)))

                            ElseIf cw.Control.GetType Is GetType(TextBox) Then
                                .Statements.Add(New CodeAssignStatement( _
                                                       New CodePropertyReferenceExpression( _
                                                          New CodeVariableReferenceExpression(cw.Control.Name), _
                                                          "ReadOnly"), _
                                                                          New CodePrimitiveExpression(False)))

                            End If
                        End If
                    End If
                End If

            Next

            ' UnLockControls(True) enables the non-key inputs. The Edit caption set next makes the
            ' following btnUpdate_Click an unlock step only.
            .Statements.Add( _
                New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeThisReferenceExpression(), _
                            "UnLockControls" _
                                    ), _
                        New CodePrimitiveExpression(True)))

            'toggle for insert mode

            .Statements.Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                               New CodeVariableReferenceExpression("btnUpdate"), "Text"), _
                        New CodePrimitiveExpression("Edit")))


        End With

        'add main method to type
        typeDeclaration.Members.Add(method)

    End Function

    ''' <summary>
    ''' Builds one public Populate_ method per foreign key field, named after the renamed control.
    ''' Each method fills its drop-down from the referenced table through a data adapter of the
    ''' provider type chosen below. Page_Load calls each one on a first request, before PopulateForm
    ''' sets SelectedValue.
    ''' </summary>
    Private Sub method_ForeignKeys(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim adapt_type As Type

        'Choose dataadapter to use
        If Me.CommonProperty.ConnectionType = DBWrapper.PROVIDER_TYPE.PROVIDER_SQLCLIENT Then
            adapt_type = GetType(System.Data.SqlClient.SqlDataAdapter)
        ElseIf Me.CommonProperty.ConnectionType = DBWrapper.PROVIDER_TYPE.PROVIDER_OleDb Then
            adapt_type = GetType(System.Data.OleDb.OleDbDataAdapter)
        End If

        Dim cw As ControlWrapper

        For Each cw In m_colControls
            If Not cw.DBField Is Nothing Then
                If cw.DBField.FOREIGN_KEY Then

                    Dim method As CodeMemberMethod

                    'declare new method
                    method = New CodeMemberMethod
                    With method
                        .Attributes = MemberAttributes.Public
                        .Name = "Populate_" & cw.Control.Name
                        'declare dataadapter
                        .Statements.Add(New CodeVariableDeclarationStatement( _
                                   adapt_type, _
                                   "obj_DataAdaptrer"))

                        ' The query lists the designer drop-down's ValueMember and DisplayMember
                        ' and the referenced table in brackets, all lowercased. Example:
                        ' ValueMember CustomerID, DisplayMember Name and table Customers give
                        ' select customerid,name from [customers]. The cast to ComboBox means
                        ' every foreign key control must be a ComboBox.
                        .Statements.Add(New CodeAssignStatement( _
                               New CodeVariableReferenceExpression("obj_DataAdaptrer"), _
                                    New CodeObjectCreateExpression(adapt_type, _
                                        New CodePrimitiveExpression( _
                                            String.Format("select {0},{1} from [{2}]", _
                                                CType(cw.Control, ComboBox).ValueMember, _
                                                CType(cw.Control, ComboBox).DisplayMember, _
                                                cw.DBField.FOREIGN_KEY_TABLE_NAME).ToLower), _
                                                    New CodePrimitiveExpression(Me.CommonProperty.ConnectionString))))

                        ' This ds is a local variable of the Populate_ method. It hides the page's
                        ' ds field inside that method, so the grid's DataSet is not touched.
                        .Statements.Add(New CodeVariableDeclarationStatement( _
                                GetType(System.Data.DataSet), "ds", _
                        New CodeObjectCreateExpression("System.Data.DataSet")))


                        .Statements.Add(New CodeMethodInvokeExpression( _
                            New CodeTypeReferenceExpression( _
                                "obj_DataAdaptrer"), _
                            "Fill", _
                            New CodeVariableReferenceExpression("ds")))

                        ' Fill puts the query result into ds.Tables(0), which becomes the
                        ' drop-down's data source.
                        .Statements.Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression( _
                                                cw.Control.Name), "DataSource"), _
                            New CodeArrayIndexerExpression( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression( _
                                        "ds"), "Tables"), New CodePrimitiveExpression(0))))

                        ' DataTextField and DataValueField are lowercased the same way as the
                        ' select list, so they name the columns as the query spells them.
                        .Statements.Add(New CodeAssignStatement( _
                           New CodePropertyReferenceExpression( _
                               New CodeVariableReferenceExpression( _
                                   cw.Control.Name), "DataTextField"), _
                           New CodePrimitiveExpression(CType(cw.Control, _
                                ComboBox).DisplayMember.ToLower)))

                        .Statements.Add(New CodeAssignStatement( _
                             New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression( _
                                     cw.Control.Name), "DataValueField"), _
                             New CodePrimitiveExpression(CType(cw.Control, _
                                  ComboBox).ValueMember.ToLower)))

                        ' DataBind runs last, after the source and both field names are set.
                        .Statements.Add( _
                            New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression( _
                                    New CodeVariableReferenceExpression( _
                                                cw.Control.Name), "DataBind")))

                    End With

                    'add main method to type
                    typeDeclaration.Members.Add(method)

                    method = Nothing

                End If

            End If


        Next

    End Sub

    ''' <summary>
    ''' Builds IsValidForm. It runs four passes over the controls and returns False at the first
    ''' failing check, after writing a message with Response.Write, or True when every check passes.
    ''' In order, the passes test required text, parse dates, fill numeric defaults and parse the
    ''' other typed text boxes. The default pass runs after the required pass, so an empty required
    ''' numeric box fails, while a nullable one gets its default and then passes the parse test.
    ''' </summary>
    Private Function method_isvalidform(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim method As CodeMemberMethod
        method = New CodeMemberMethod
        With method
            .Name = "IsValidForm"
            'declare return type as boolean
            .ReturnType = New CodeTypeReference(GetType(Boolean))

            Dim ifStatement As CodeConditionStatement

            Dim cw As ControlWrapper
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then
                    ' A field counts as required when it is not nullable, not a Guid and not
                    ' identity, and its control is not a check box, picture or drop-down. Only its
                    ' Text is tested, and only for being empty.
                    If Not cw.DBField.IS_NULLABLE Then

                        If cw.DBField.CLRType IsNot GetType(Guid) Then

                            If cw.Control.GetType IsNot GetType(CheckBox) AndAlso cw.Control.GetType IsNot GetType(PictureBox) AndAlso cw.Control.GetType IsNot GetType(ComboBox) AndAlso cw.DBField.IS_IDENTITY = False Then
                                ifStatement = New CodeConditionStatement

                                With ifStatement
                                    .Condition = New CodeBinaryOperatorExpression( _
                                        New CodePropertyReferenceExpression( _
                                            New CodeVariableReferenceExpression( _
                                                cw.Control.Name), "Text"), CodeBinaryOperatorType.ValueEquality, _
                                        New CodePrimitiveExpression(""))

                                    ' The message names the column in lower case, and the method
                                    ' returns False at once, so only the first empty required
                                    ' field is reported.
                                    .TrueStatements.Add(New CodeMethodInvokeExpression( _
                                        New CodeMethodReferenceExpression( _
                                                New CodeTypeReferenceExpression("Response"), "Write"), _
                                                    New CodePrimitiveExpression("Please enter a valid value for " & cw.DBField.COLUMN_NAME.ToLower & " .")))
                                    .TrueStatements.Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))


                                End With

                                .Statements.Add(ifStatement)

                            ElseIf cw.Control.GetType Is GetType(PictureBox) Then

                            End If

                        End If

                    End If

                End If

            Next

            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then
                    ' Any control bound to a Date field whose Text is not empty must pass
                    ' Date.Parse. The parsed value is discarded; only the exception matters. Empty
                    ' text is allowed here, and the insert and update handlers then leave the
                    ' property unset.
                    If cw.DBField.CLRType Is GetType(Date) Then

                        ifStatement = New CodeConditionStatement

                        With ifStatement
                            .Condition = New CodeBinaryOperatorExpression( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression( _
                                        cw.Control.Name), "Text"), CodeBinaryOperatorType.IdentityInequality, _
                                    New CodePrimitiveExpression(""))

                            Dim tc As New CodeTryCatchFinallyStatement()

                            With tc
                                .TryStatements.Add(New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodeTypeReferenceExpression( _
                                            cw.DBField.CLRType), "Parse"), New CodeExpression() { _
                                                New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression( _
                                                        cw.Control.Name), "Text")}))


                            End With

                            Dim catchclause As CodeCatchClause
                            If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then
                                catchclause = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
                            Else
                                catchclause = New CodeCatchClause()
                            End If

                            catchclause.Statements.Add(New CodeMethodInvokeExpression( _
                                   New CodeMethodReferenceExpression( _
                                       New CodeTypeReferenceExpression("Response"), "Write"), _
                                           New CodePrimitiveExpression("Please enter a valid value for " & cw.DBField.COLUMN_NAME.ToLower & " .")))
                            catchclause.Statements.Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))

                            tc.CatchClauses.Add(catchclause)

                            .TrueStatements.Add(tc)

                        End With

                        .Statements.Add(ifStatement)

                    End If

                End If
            Next

            For Each cw In m_colControls
                If Not cw.DBField Is Nothing Then
                    ' An empty numeric text box gets the text of ControlWrapper.DefaultText for
                    ' its type name. That value is taken at generation time, written as a literal,
                    ' and ToString is called on it in the generated code. The Parse calls in the
                    ' next pass and in the handlers then see that text instead of an empty string.
                    If cw.Control.GetType Is GetType(TextBox) Then
                        Select Case cw.DBField.CLRType.Name
                            Case GetType(Integer).Name, GetType(Short).Name, GetType(Int32).Name, GetType(Integer).Name, _
                                GetType(Long).Name, GetType(Decimal).Name, GetType(Double).Name, GetType(Int64).Name, _
                                GetType(Single).Name, GetType(Long).Name, GetType(Byte).Name

                                ifStatement = New CodeConditionStatement
                                With ifStatement
                                    .Condition = New CodeBinaryOperatorExpression( _
                                        New CodePropertyReferenceExpression( _
                                            New CodeVariableReferenceExpression( _
                                                cw.Control.Name), "Text"), _
                                                    CodeBinaryOperatorType.ValueEquality, _
                                                    New CodePrimitiveExpression(""))

                                    .TrueStatements.Add(New CodeAssignStatement( _
                                                    New CodePropertyReferenceExpression( _
                                                            New CodeVariableReferenceExpression( _
                                                                cw.Control.Name), "Text"), _
                                                                 New CodeMethodInvokeExpression( _
                                                                    New CodeMethodReferenceExpression( _
                                                                        New CodePrimitiveExpression(ControlWrapper.DefaultText(cw.DBField.CLRType.Name)), _
                                                                            "ToString"), _
                                                                            New CodeExpression() _
                                                                                {})))
                                End With

                                .Statements.Add(ifStatement)
                        End Select

                    End If
                End If
            Next

            For Each cw In m_colControls
                ' The last pass parses every text box whose field is not String, Guid or Date with
                ' that type's Parse. A box that throws gets a message naming cw.LabelText and
                ' makes the method return False. Example: an Int32 field with text 12a fails here,
                ' while an empty Int32 box has already received its default.
                If Not cw.DBField Is Nothing AndAlso Not cw.DBField.CLRType Is Nothing AndAlso cw.Control.GetType Is GetType(TextBox) AndAlso cw.DBField.CLRType IsNot GetType(String) AndAlso cw.DBField.CLRType IsNot GetType(Guid) AndAlso cw.DBField.CLRType IsNot GetType(Date) Then
                    Dim tc As New CodeTryCatchFinallyStatement()
                    With tc
                        .TryStatements.Add(New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                                New CodeTypeReferenceExpression( _
                                    cw.DBField.CLRType), "Parse"), New CodeExpression() { _
                                        New CodePropertyReferenceExpression( _
                                            New CodeVariableReferenceExpression( _
                                                cw.Control.Name), "Text")}))

                    End With

                    Dim catchclause As CodeCatchClause
                    If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then
                        catchclause = New CodeCatchClause("ex", New CodeTypeReference("System.Exception"))
                    Else
                        catchclause = New CodeCatchClause()
                    End If

                    catchclause.Statements.Add(New CodeMethodInvokeExpression( _
                    New CodeMethodReferenceExpression( _
                        New CodeTypeReferenceExpression("Response"), "Write"), _
                            New CodePrimitiveExpression("Please enter a valid value for " & cw.LabelText.ToLower & " .")))
                    catchclause.Statements.Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(False)))

                    tc.CatchClauses.Add(catchclause)

                    .Statements.Add(tc)

                End If
            Next


            ' True is returned only after every pass has found nothing to reject.
            .Statements.Add(New CodeMethodReturnStatement(New CodePrimitiveExpression(True)))


        End With

        'add main method to type
        typeDeclaration.Members.Add(method)

    End Function

    ''' <summary>
    ''' Builds the attribute text for one asp: tag: ReadOnly when needed, then id, runat and Text
    ''' from the renamed designer control, and then either the DataGrid settings or a Width.
    ''' Example: a TextBox named txtName with empty Text and Width 120 gives  id =  "txtName" runat
    ''' = "server" Text = "" Width = "120".
    ''' </summary>
    Private Function AddProperties(ByVal controlwrapper As ControlWrapper) As String

        Dim stringBuilder As New StringBuilder
        Dim controlName As System.Windows.Forms.Control = controlwrapper.Control

        With stringBuilder
            If Not controlwrapper.DBField Is Nothing Then
                ' ReadOnly is written for any identity field and for a Guid field shown in a text
                ' box. These are the fields btnInsert_Click fills without user input.
                If controlwrapper.DBField.IS_IDENTITY OrElse (controlwrapper.DBField.CLRType Is GetType(Guid) AndAlso controlwrapper.Control.GetType Is GetType(System.Windows.Forms.TextBox)) Then
                    .Append(" ReadOnly = True ")
                End If
            End If
            .AppendFormat(" id =  ""{0}""", controlName.Name)
            .Append(" runat = ""server""")
            ' Text carries the designer caption, so labels and buttons keep their captions. The
            ' Text of an input box is used as its starting value.
            .AppendFormat(" Text = ""{0}""", controlName.Text)


            ' The ListView, renamed dgData, gets numeric paging at 5 rows a page and sorting.
            ' Those settings raise the PageIndexChanged and SortCommand events that OnInit
            ' attaches to dgData_Page and dgData_SortCommand.
            If controlName.GetType Is GetType(ListView) Then
                .Append(" PagerStyle-Mode = NumericPages AllowSorting=""True"" AllowPaging = True PageSize = 5 ")
                .Append(" BorderColor=#d2dce4 CellPadding=2 BorderWidth=1 Font-Size=8 ")
                .Append(" HeaderStyle-BackColor =#3a6ea5 HeaderStyle-ForeColor=white  ")
            Else
                ' Width is the designer control's pixel width, written as a bare number.
                .AppendFormat(" Width = ""{0}""", controlName.Width)
            End If

        End With

        Return stringBuilder.ToString

    End Function


    ''' <summary>
    ''' The order matters. ToWebControl renames the controls and sets their web control type
    ''' names, and both the markup and the code-behind read those names. If either builder ran
    ''' first, it would write the designer names, and the ids in the .aspx would not match the
    ''' fields in the class.
    ''' </summary>
    Public Sub CreateWebForm()

        ToWebControl()
        BuildASPXfile()
        BuildCodeBehind()

    End Sub

    ''' <summary>
    ''' Fields are protected so the page class compiled from the .aspx, which derives from this
    ''' class, can assign the control with the matching id to each one. The field type is the
    ''' WebControl name set by ToWebControl.
    ''' </summary>
    Private Sub GenerateFields(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim codeField As CodeMemberField

        Dim cw As ControlWrapper

        ' Every control gets a field, labels and buttons included, because the generated handlers
        ' refer to btnInsert, btnUpdate, btnDelete, btnCancel and dgData by name. A PictureBox
        ' must have a DBField, since its file input field is named file plus the column name, the
        ' same id BuildASPXfile writes.
        For Each cw In Controls()

            codeField = New CodeMemberField(cw.WebControl, cw.Control.Name)
            codeField.Attributes = MemberAttributes.Family
            typeDeclaration.Members.Add(codeField)

            If cw.Control.GetType Is GetType(PictureBox) Then
                codeField = New CodeMemberField(GetType(System.Web.UI.HtmlControls.HtmlInputFile), "file" & cw.DBField.COLUMN_NAME)
                codeField.Attributes = MemberAttributes.Family
                typeDeclaration.Members.Add(codeField)
            End If

        Next

        'CodeDom to add private field 
        If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then
            ' Visual Basic output gets one extra protected Object field named
            ' designerPlaceholderDeclaration.
            codeField = New CodeMemberField(GetType(Object), _
                "designerPlaceholderDeclaration")
            codeField.Attributes = MemberAttributes.Family
            typeDeclaration.Members.Add(codeField)
        End If

        ' add simple field  
        typeDeclaration.Members.Add(New CodeMemberField( _
            GetType(DataSet), "ds"))

        ' ds and _ds are plain instance fields, so they hold data only within the request that
        ' filled them. PopulateList refills them before PopulateForm reads _ds.
        typeDeclaration.Members.Add(New CodeMemberField( _
           GetType(DataSet), "_ds"))

        cw = Nothing


    End Sub

    ''' <summary>
    ''' Builds btnCancel_Click. It puts the buttons in the new-entry state, Insert on and the rest
    ''' off, and calls RefreshForm to clear and unlock the inputs. It touches neither the database
    ''' nor the grid.
    ''' </summary>
    Private Sub method_cancel(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            .Name = "btnCancel_Click"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Object), "sender"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(EventArgs), "e"))


            .Statements.Add(New CodeAssignStatement( _
                                 New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("btnInsert"), _
                                    "Enabled"), _
                                 New CodePrimitiveExpression(True)))

            .Statements.Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                     New CodeVariableReferenceExpression("btnUpdate"), _
                     "Enabled"), _
                  New CodePrimitiveExpression(False)))

            .Statements.Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                     New CodeVariableReferenceExpression("btnDelete"), _
                     "Enabled"), _
                  New CodePrimitiveExpression(False)))

            .Statements.Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                     New CodeVariableReferenceExpression("btnCancel"), _
                     "Enabled"), _
                  New CodePrimitiveExpression(False)))

            .Statements.Add( _
                New CodeMethodInvokeExpression( _
                    New CodeMethodReferenceExpression( _
                        New CodeThisReferenceExpression(), _
                        "RefreshForm")))


        End With

        typeDeclaration.Members.Add(method)

    End Sub

    Private Sub BuildOnInitMethod(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim method As New CodeMemberMethod()
        Dim method_invoke As CodeMethodInvokeExpression

        method.Name = "OnInit"
        method.Attributes = MemberAttributes.Override Or _
                MemberAttributes.Family

        Dim e As _
            New CodeParameterDeclarationExpression( _
                GetType(EventArgs), "e")

        method.Parameters.Add(e)

        '  Call the InitComponent method of the class  
        method_invoke = New CodeMethodInvokeExpression( _
            New CodeThisReferenceExpression(), _
            "InitializeComponent")

        method.Statements.Add(method_invoke)

        '  call base.OnInit(e) 
        '  CodeDom uses CodeBaseReferenceExpression for base references 
        method_invoke = New CodeMethodInvokeExpression( _
            New CodeBaseReferenceExpression(), _
            "OnInit", _
            New CodeFieldReferenceExpression( _
                Nothing, "e"))

        ' A field reference with no target object is written as the bare name e, which resolves to
        ' the method's parameter.
        method.Statements.Add(method_invoke)

        With method.Statements
            .Add( _
                New CodeAttachEventStatement( _
                    New CodeThisReferenceExpression(), _
                    "Load", _
                    New CodeDelegateCreateExpression( _
                        New CodeTypeReference("System.EventHandler"), _
                        New CodeThisReferenceExpression(), _
                        "Page_Load")))

            ' Each button handler is attached to the field of the same name declared by
            ' GenerateFields. The markup id must match that name for the field to be assigned.
            .Add( _
                New CodeAttachEventStatement( _
                    New CodeVariableReferenceExpression("btnInsert"), _
                    "Click", _
                    New CodeDelegateCreateExpression( _
                        New CodeTypeReference("System.EventHandler"), _
                        New CodeThisReferenceExpression(), _
                        "btnInsert_Click")))

            .Add( _
                New CodeAttachEventStatement( _
                    New CodeVariableReferenceExpression("btnUpdate"), _
                    "Click", _
                    New CodeDelegateCreateExpression( _
                        New CodeTypeReference("System.EventHandler"), _
                        New CodeThisReferenceExpression(), _
                        "btnUpdate_Click")))

            .Add( _
                New CodeAttachEventStatement( _
                    New CodeVariableReferenceExpression("btnDelete"), _
                    "Click", _
                    New CodeDelegateCreateExpression( _
                        New CodeTypeReference("System.EventHandler"), _
                        New CodeThisReferenceExpression(), _
                        "btnDelete_Click")))

            .Add( _
                New CodeAttachEventStatement( _
                    New CodeVariableReferenceExpression("btnCancel"), _
                    "Click", _
                    New CodeDelegateCreateExpression( _
                        New CodeTypeReference("System.EventHandler"), _
                        New CodeThisReferenceExpression(), _
                        "btnCancel_Click")))


            ' The DataGrid event delegate types are written unqualified and resolve through the
            ' System.Web.UI.WebControls import added in BuildCodeBehind.
            .Add( _
                New CodeAttachEventStatement( _
                    New CodeVariableReferenceExpression("dgData"), _
                    "PageIndexChanged", _
                    New CodeDelegateCreateExpression( _
                        New CodeTypeReference("DataGridPageChangedEventHandler"), _
                        New CodeThisReferenceExpression(), _
                        "dgData_Page")))

            .Add( _
                New CodeAttachEventStatement( _
                    New CodeVariableReferenceExpression("dgData"), _
                    "SortCommand", _
                    New CodeDelegateCreateExpression( _
                        New CodeTypeReference("DataGridSortCommandEventHandler"), _
                        New CodeThisReferenceExpression(), _
                        "dgData_SortCommand")))

            .Add( _
                New CodeAttachEventStatement( _
                    New CodeVariableReferenceExpression("dgData"), _
                    "ItemDataBound", _
                    New CodeDelegateCreateExpression( _
                        New CodeTypeReference("DataGridItemEventHandler"), _
                        New CodeThisReferenceExpression(), _
                        "dgData_ItemDataBound")))
        End With

        typeDeclaration.Members.Add(method)

    End Sub

    ''' <summary>
    ''' Builds dgData_Page, which moves the grid to the chosen page without reading the database. It
    ''' stores the new index in Session("currentpage"), rebuilds a DataView from the table
    ''' PopulateList saved in Session("data"), reapplies any saved sort, binds, rewrites the row
    ''' links and clears the form with RefreshForm.
    ''' </summary>
    Private Sub method_dgData_Page(ByRef typeDeclaration As CodeTypeDeclaration)

        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            .Name = "dgData_Page"
            Dim param1 As New CodeParameterDeclarationExpression(GetType(System.Object), "source")
            .Parameters.Add(param1)

            Dim param2 As New CodeParameterDeclarationExpression(GetType(System.Web.UI.WebControls.DataGridPageChangedEventArgs), "e")
            .Parameters.Add(param2)

            ' e.NewPageIndex is the page whose pager link was clicked. It is set before binding,
            ' so DataBind produces that page's items.
            .Statements.Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                           New CodeVariableReferenceExpression("dgData"), "CurrentPageIndex"), _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression("e"), "NewPageIndex")))

            ' Page_Load reads currentpage back on a first request. A click on a row link is a new
            ' GET, so it shows the same page, and the link's rowid points at the same item.
            .Statements.Add(New CodeMethodInvokeExpression( _
                New CodeMethodReferenceExpression( _
                         New CodeTypeReferenceExpression("Session"), "Add"), _
                                            New CodeExpression() { _
                                             New CodePrimitiveExpression("currentpage"), _
                                             New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression( _
                                                   "dgData"), _
                                                "CurrentPageIndex")}))

            ' The cast to DataTable is needed because Session items are typed Object.
            .Statements.Add(New _
                            CodeVariableDeclarationStatement(GetType(System.Data.DataView), "dv", New CodeObjectCreateExpression( _
                                                            GetType(System.Data.DataView), _
                                                                New CodeExpression() { _
                                                                 New CodeCastExpression( _
                                                                 GetType(System.Data.DataTable), _
                                                                           New CodeArrayIndexerExpression( _
                                                                                       New CodeTypeReferenceExpression( _
                                                                                           "Session"), _
                                                                                       New CodeExpression() {New CodePrimitiveExpression("data")}))})))

            Dim trycatch1 As New CodeTryCatchFinallyStatement()
            trycatch1.TryStatements.Add(New CodeAssignStatement( _
            New CodePropertyReferenceExpression( _
                New CodeVariableReferenceExpression("dv"), _
                "Sort"), _
            New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                                                New CodeArrayIndexerExpression( _
                                                    New CodeTypeReferenceExpression( _
                                                        "Session"), _
                                                    New CodeExpression() {New CodePrimitiveExpression("sort")}), "ToString"), _
                                                                                        New CodeExpression() {})))

            ' As in PopulateList, a missing or rejected sort expression is swallowed and the view
            ' keeps table order.
            trycatch1.CatchClauses.Add(New CodeCatchClause("ex"))

            .Statements.Add(trycatch1)
            ' The view is bound anew because the grid does not keep its data source between
            ' requests. Only the table saved in Session is reused.
            .Statements.Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                             New CodeVariableReferenceExpression("dgData"), "DataSource"), _
                     New CodeVariableReferenceExpression("dv")))

            .Statements.Add( _
                  New CodeMethodInvokeExpression( _
                     New CodeMethodReferenceExpression( _
                         New CodeVariableReferenceExpression("dgData"), "DataBind"), _
                                             New CodeExpression() {}))

            .Statements.Add(New CodeMethodInvokeExpression( _
                                 New CodeMethodReferenceExpression( _
                                    New CodeThisReferenceExpression, "BuildHyperLinks"), _
                                             New CodeExpression() {}))

            ' RefreshForm clears the inputs and resets btnUpdate to Edit after each page change.
            .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression( _
                    New CodeThisReferenceExpression, "RefreshForm")))


        End With

        typeDeclaration.Members.Add(method)

    End Sub

    ''' <summary>
    ''' Builds dgData_SortCommand. It sorts the saved table by the clicked column's SortExpression,
    ''' stores that expression in Session("sort") for PopulateList and dgData_Page to reapply, and
    ''' rebinds the grid and its links. CurrentPageIndex is not changed, so the same page number is
    ''' shown in the new order.
    ''' </summary>
    Private Sub method_dgData_SortCommand(ByRef typeDeclaration As CodeTypeDeclaration)

        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            .Name = "dgData_SortCommand"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "source"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Web.UI.WebControls.DataGridSortCommandEventArgs), "e"))

        End With

        With method.Statements


            .Add(New _
                            CodeVariableDeclarationStatement(GetType(System.Data.DataView), "dv", New CodeObjectCreateExpression( _
                                                            GetType(System.Data.DataView), _
                                                                New CodeExpression() { _
                                                                 New CodeCastExpression( _
                                                                 GetType(System.Data.DataTable), _
                                                                           New CodeArrayIndexerExpression( _
                                                                                       New CodeTypeReferenceExpression( _
                                                                                           "Session"), _
                                                                                       New CodeExpression() {New CodePrimitiveExpression("data")}))})))

            ' SortExpression is assigned as the DataView sort string, so it must name a column the
            ' saved table holds.
            .Add(New CodeAssignStatement( _
                New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression("dv"), _
                    "Sort"), _
                New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression("e"), "SortExpression")))

            ' The stored expression outlives this request, so later reloads and page changes keep
            ' the chosen order.
            .Add(New CodeAssignStatement( _
                New CodeArrayIndexerExpression( _
                    New CodeTypeReferenceExpression( _
                        "Session"), _
                    New CodeExpression() {New CodePrimitiveExpression("sort")}), _
                New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression("e"), "SortExpression")))


            .Add(New CodeAssignStatement( _
                  New CodePropertyReferenceExpression( _
                             New CodeVariableReferenceExpression("dgData"), "DataSource"), _
                     New CodeVariableReferenceExpression("dv")))

            .Add( _
                  New CodeMethodInvokeExpression( _
                     New CodeMethodReferenceExpression( _
                         New CodeVariableReferenceExpression("dgData"), "DataBind"), _
                                             New CodeExpression() {}))
            .Add(New CodeMethodInvokeExpression( _
                                New CodeMethodReferenceExpression( _
                                   New CodeThisReferenceExpression, "BuildHyperLinks"), _
                                            New CodeExpression() {}))

        End With

        typeDeclaration.Members.Add(method)
    End Sub

    ''' <summary>
    ''' Builds BuildHyperLinks, which turns the first cell of each item on the current page into a
    ''' link back to the form, with that item's index as rowid. It must run after every DataBind,
    ''' since binding recreates the cells. The param1 attribute it leaves is what PopulateForm reads
    ''' for a key in grid column 1.
    ''' </summary>
    Private Sub method_BuildHyperLinks(ByRef typeDeclaration As CodeTypeDeclaration)

        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            .Name = "BuildHyperLinks"
        End With

        With method.Statements

            'build hyperlink
            Dim iteration As New CodeIterationStatement

            'declare var
            .Add(New CodeVariableDeclarationStatement(GetType(Int32), "i"))

            With iteration

                .InitStatement = New CodeAssignStatement( _
                                   New CodeVariableReferenceExpression("i"), _
                                   New CodePrimitiveExpression(0))

                ' dgData.Items holds only the items of the current page. With PageSize 5, i, and
                ' so rowid, runs from 0 to at most 4.
                .TestExpression = New CodeBinaryOperatorExpression( _
                                      New CodeVariableReferenceExpression("i"), _
                                       CodeBinaryOperatorType.LessThan, _
                                        New CodePropertyReferenceExpression( _
                                            New CodePropertyReferenceExpression( _
                                                    New CodeVariableReferenceExpression("dgData"), _
                                                    "Items"), "Count"))

                .IncrementStatement = _
                            New CodeAssignStatement( _
                                New CodeVariableReferenceExpression("i"), _
                                    New CodeBinaryOperatorExpression( _
                                        New CodeVariableReferenceExpression("i"), _
                                        CodeBinaryOperatorType.Add, _
                                        New CodePrimitiveExpression(1)))

                ' cellText is one CodeDom expression object used below both as an assignment
                ' target and as a source. CodeDom writes it out in full at each place.
                Dim cellText As CodePropertyReferenceExpression = _
                    New CodePropertyReferenceExpression( _
                        New CodeArrayIndexerExpression( _
                            New CodePropertyReferenceExpression( _
                                New CodeArrayIndexerExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression("dgData"), "Items"), _
                                    New CodeVariableReferenceExpression("i")), _
                                "Cells"), _
                            New CodePrimitiveExpression(0)), _
                        "Text")

                'make row header a hyperlink
                'keep the original text in an attribute
                .Statements.Add( _
                    New CodeAssignStatement( _
                        New CodeArrayIndexerExpression( _
                            New CodePropertyReferenceExpression( _
                                New CodeArrayIndexerExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeArrayIndexerExpression( _
                                            New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression("dgData"), "Items"), _
                                            New CodeVariableReferenceExpression("i")), _
                                        "Cells"), _
                                    New CodePrimitiveExpression(0)), _
                                "Attributes"), _
                            New CodePrimitiveExpression("param1")), _
                        cellText))

                ' Example: with FormName Orders, grid row 2 whose first cell reads A&B becomes
                ' <a href=Orders.aspx?rowid=2>A&amp;B</a>. A click on it is a GET, which is
                ' the case Page_Load answers with PopulateForm.
                .Statements.Add( _
                        New CodeAssignStatement( _
                            cellText, _
                                   New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                                   New CodeTypeReferenceExpression("System.String"), _
                                    "Concat"), New CodePrimitiveExpression("<a href="), _
                                   New CodePrimitiveExpression(Me.CommonProperty.FormName & ".aspx"), _
                                   New CodePrimitiveExpression("?rowid="), _
                                   New CodeVariableReferenceExpression("i"), _
                                   New CodePrimitiveExpression(">"), _
                                   New CodeMethodInvokeExpression( _
                                       New CodeMethodReferenceExpression( _
                                           New CodeTypeReferenceExpression("System.Web.HttpUtility"), _
                                           "HtmlEncode"), _
                                       cellText), _
                                   New CodePrimitiveExpression("</a>"))))

                cellText = Nothing

            End With

            .Add(iteration)

        End With

        typeDeclaration.Members.Add(method)

    End Sub


    ''' <summary>
    ''' Builds Page_Load. On a first request it sets the buttons for a new entry, restores the saved
    ''' grid page, loads the grid with PopulateList and fills each foreign key drop-down, all inside
    ''' a try block that writes any error message. After that, outside the try, a GET carrying rowid
    ''' loads that row with PopulateForm.
    ''' </summary>
    Private Sub BuildPageLoadMethod(ByRef typeDeclaration As CodeTypeDeclaration)
        Dim method As New CodeMemberMethod()

        method.Name = "Page_Load"

        Dim sender As _
            New CodeParameterDeclarationExpression( _
                GetType(Object), "sender")

        method.Parameters.Add(sender)

        Dim e As _
            New CodeParameterDeclarationExpression( _
                GetType(EventArgs), "e")

        method.Parameters.Add(e)

        With method.Statements
            Dim tc As New CodeTryCatchFinallyStatement()
            With tc.TryStatements

                ' if not postback - disable buttons
                Dim notPostBack As New CodeConditionStatement
                With notPostBack
                    .Condition = New CodeBinaryOperatorExpression( _
                        New CodePropertyReferenceExpression( _
                            New CodeTypeReferenceExpression("Page"), _
                                        "IsPostBack"), _
                        CodeBinaryOperatorType.ValueEquality, _
                       New CodePrimitiveExpression(False))

                    With .TrueStatements
                        ' A first request starts in the new-entry state: only Insert is enabled.
                        .Add(New CodeAssignStatement( _
                              New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnInsert"), _
                                 "Enabled"), _
                              New CodePrimitiveExpression(True)))
                        .Add(New CodeAssignStatement( _
                              New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnUpdate"), _
                                 "Enabled"), _
                              New CodePrimitiveExpression(False)))
                        .Add(New CodeAssignStatement( _
                              New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnDelete"), _
                                 "Enabled"), _
                              New CodePrimitiveExpression(False)))
                        .Add(New CodeAssignStatement( _
                              New CodePropertyReferenceExpression( _
                                 New CodeVariableReferenceExpression("btnCancel"), _
                                 "Enabled"), _
                              New CodePrimitiveExpression(False)))

                        'restore the current page of the grid
                        Dim currentPage As New CodeConditionStatement
                        With currentPage
                            ' Session("currentpage") is set by dgData_Page. The index must be
                            ' restored before PopulateList binds, so that a rowid from a link
                            ' built on page 2 still means an item on page 2.
                            .Condition = New CodeBinaryOperatorExpression( _
                                New CodeArrayIndexerExpression( _
                                    New CodeTypeReferenceExpression("Session"), _
                                    New CodeExpression() {New CodePrimitiveExpression("currentpage")}), _
                                CodeBinaryOperatorType.IdentityInequality, _
                                New CodePrimitiveExpression(Nothing))

                            .TrueStatements.Add(New CodeAssignStatement( _
                                New CodePropertyReferenceExpression( _
                                    New CodeVariableReferenceExpression("dgData"), "CurrentPageIndex"), _
                                New CodeMethodInvokeExpression( _
                                    New CodeMethodReferenceExpression( _
                                        New CodeTypeReferenceExpression("System.Int32"), "Parse"), _
                                    New CodeExpression() {New CodeMethodInvokeExpression( _
                                        New CodeMethodReferenceExpression( _
                                            New CodeArrayIndexerExpression( _
                                                New CodeTypeReferenceExpression("Session"), _
                                                New CodeExpression() {New CodePrimitiveExpression("currentpage")}), _
                                            "ToString"), _
                                        New CodeExpression() {})})))
                        End With

                        .Add(currentPage)

                        ' PopulateList comes after the page restore and before the Populate_
                        ' calls. PopulateForm, which runs later, needs both the bound grid and the
                        ' filled drop-downs.
                        .Add( _
                              New CodeMethodInvokeExpression( _
                                      New CodeMethodReferenceExpression( _
                                          New CodeThisReferenceExpression(), "PopulateList"), New CodeExpression() {}))


                        Dim cw As ControlWrapper

                        ' The Populate_ names match those method_ForeignKeys generates from the
                        ' same renamed controls.
                        For Each cw In m_colControls
                            If Not cw.DBField Is Nothing Then
                                If cw.DBField.FOREIGN_KEY Then
                                    ' call populate function

                                    .Add( _
                                         New CodeMethodInvokeExpression( _
                                                 New CodeMethodReferenceExpression( _
                                                     New CodeThisReferenceExpression(), "Populate_" & cw.Control.Name), New CodeExpression() {}))

                                End If
                            End If
                        Next
                    End With
                End With

                .Add(notPostBack)

            End With

            CatchException(tc, "ex", GetType(Exception))

            .Add(tc)

            'if a row is requested - populate form
            Dim rowIdCondition As New CodeConditionStatement
            Dim hasRowId As CodeBinaryOperatorExpression
            Dim isGetRequest As CodeBinaryOperatorExpression

            With rowIdCondition
                hasRowId = New CodeBinaryOperatorExpression( _
                    New CodeArrayIndexerExpression( _
                        New CodePropertyReferenceExpression( _
                            New CodeTypeReferenceExpression("Request"), _
                            "QueryString"), _
                        New CodeExpression() {New CodePrimitiveExpression("rowid")}), _
                    CodeBinaryOperatorType.IdentityInequality, _
                    New CodePrimitiveExpression(Nothing))

                ' The GET test keeps button postbacks from reloading the record over the user's
                ' edits. The form posts back to its own URL, query string included, so rowid is
                ' still present on a POST.
                isGetRequest = New CodeBinaryOperatorExpression( _
                    New CodeArrayIndexerExpression( _
                        New CodePropertyReferenceExpression( _
                            New CodeTypeReferenceExpression("Request"), _
                            "ServerVariables"), _
                        New CodeExpression() {New CodePrimitiveExpression("REQUEST_METHOD")}), _
                    CodeBinaryOperatorType.ValueEquality, _
                    New CodePrimitiveExpression("GET"))

                ' Both operands are Boolean, so BitwiseAnd gives true only when rowid is present
                ' and the request method is GET.
                .Condition = New CodeBinaryOperatorExpression(hasRowId, CodeBinaryOperatorType.BitwiseAnd, isGetRequest)

                .TrueStatements.Add(New CodeMethodInvokeExpression( _
                        New CodeMethodReferenceExpression( _
                            New CodeThisReferenceExpression(), "PopulateForm")))
            End With

            .Add(rowIdCondition)

            rowIdCondition = Nothing
        End With

        typeDeclaration.Members.Add(method)

    End Sub

    ''' <summary>
    ''' Builds an empty InitializeComponent. OnInit calls it, so it must exist even with no body.
    ''' </summary>
    Private Sub BuildInitializeComponentMethod(ByRef typeDeclaration As CodeTypeDeclaration)

        'create method
        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            .Name = "InitializeComponent"

        End With

        typeDeclaration.Members.Add(method)

    End Sub
    ''' <summary>
    ''' Puts the page class, named FormName and derived from System.Web.UI.Page, into namespace
    ''' Sample, matching the Inherits value BuildASPXfile writes. It then adds every field and
    ''' method to that class and has CodeDomUtil write the file named FormName.aspx plus the
    ''' extension for the chosen language. Every method name the generated code calls, such as
    ''' PopulateList, PopulateForm and RefreshForm, is produced here.
    ''' </summary>
    Private Sub BuildCodeBehind()

        'Define DOM scope
        Dim provider As CodeDomProvider = Nothing

        'create namespace
        Dim ns As CodeNamespace = New CodeNamespace("Sample")

        '-create imports section
        With ns
            ' These imports let the generated code name Page and the DataGrid event types without
            ' namespaces. Types passed to CodeDom as Type objects, such as DataSet and DataView,
            ' are written with their full names anyway.
            .Imports.Add(New CodeNamespaceImport("System"))
            .Imports.Add(New CodeNamespaceImport("System.Web.SessionState"))
            .Imports.Add(New CodeNamespaceImport("System.Web.UI"))
            .Imports.Add(New CodeNamespaceImport("System.Web.UI.WebControls"))
        End With

        'create type
        Dim typeDeclaration As CodeTypeDeclaration = _
        New CodeTypeDeclaration(Me.CommonProperty.FormName)

        'set inheritance
        typeDeclaration.BaseTypes.Add("System.Web.UI.Page")

        'generate code
        GenerateFields(typeDeclaration)

        ' Member order only changes the layout of the written file. The generated methods refer to
        ' each other and to the fields by name, wherever they appear in the class.
        BuildOnInitMethod(typeDeclaration)

        ' create the main method
        BuildPageLoadMethod(typeDeclaration)

        BuildInitializeComponentMethod(typeDeclaration)

        method_refresh(typeDeclaration)

        method_PopulateList(typeDeclaration)
        ' method_PopulateForm_Ex generates the method named PopulateForm that Page_Load calls.
        method_PopulateForm_Ex(typeDeclaration)
        method_insert(typeDeclaration)
        method_update(typeDeclaration)
        method_delete(typeDeclaration)
        method_cancel(typeDeclaration)
        method_isvalidform(typeDeclaration)
        method_ForeignKeys(typeDeclaration)

        method_dgData_Page(typeDeclaration)
        method_dgData_SortCommand(typeDeclaration)
        method_dgData_ItemDataBound(typeDeclaration)
        method_BuildHyperLinks(typeDeclaration)

        method_UnLockControls(typeDeclaration)

        'add type declaration to namespace
        ns.Types.Add(typeDeclaration)

        'Generate source code from DOM
        CodeDomUtil.Generate( _
            System.IO.Path.Combine(Me.CommonProperty.Path, Me.CommonProperty.FormName & ".aspx" & _
                        CodeDomUtil.FileExtension(Me.CommonProperty.Language)), Me.CommonProperty.Language, ns)

    End Sub
    Private Sub BuildASPXfile()

        Dim fileextension As String
        Dim filename As String = Me.CommonProperty.Path & "\" & Me.CommonProperty.FormName & ".aspx"
        Dim language As String
        Dim sWriter As New IO.StreamWriter(filename)

        Select Case Me.CommonProperty.Language
            Case EnumLanguage.CSharp
                language = "C#"
                fileextension = "cs"
            Case EnumLanguage.VBDotNet
                language = "vb"
                fileextension = "vb"
        End Select

        Dim sbuilder As New StringBuilder

        ' Codebehind names FormName.aspx.cs or FormName.aspx.vb, and Inherits names
        ' Sample.FormName, the namespace and class BuildCodeBehind generates. Example: FormName
        ' Orders in C# gives Codebehind="Orders.aspx.cs" Inherits="Sample.Orders".
        sWriter.WriteLine(String.Format("<%@ Page language=""{0}"" AutoEventWireup=""false"" Codebehind=""{1}.aspx.{2}"" Inherits=""Sample.{3}""%>", language, Me.CommonProperty.FormName, fileextension, Me.CommonProperty.FormName))

        sWriter.WriteLine("<HTML>")
        sWriter.WriteLine("<HEAD>")
        sWriter.WriteLine("<style>")
        sWriter.WriteLine("body,input,span { font-size:11; font-family:tahoma;color:#3a6ea5; }")
        sWriter.WriteLine("a:link{color: #0887dd}a:visited{color: #0887dd}a:hover{color: #0060a0}")
        sWriter.WriteLine("select{font-size:11; font-family:tahoma;color:#3a6ea5; }")
        sWriter.WriteLine("</style>")
        sWriter.WriteLine("</HEAD>")

        sWriter.WriteLine("<body MS_POSITIONING=""GridLayout"">")

        sWriter.WriteLine("<div align =center >")

        sWriter.WriteLine("<form id=""Form1"" method=""post"" runat=""server"">")


        'write controls
        With sWriter

            ' icount counts buttons, starting at 1. The first button opens a spacer row and a new
            ' row, and the fourth closes that row, so four buttons sit side by side in one cell.
            Dim icount As Integer = 1

            sWriter.WriteLine("<table cellpadding =0 cellspacing =0>")

            Dim cw As ControlWrapper
            For Each cw In m_colControls
                ' A Label opens a row and a cell and leaves both open. The input written after it
                ' shares the cell and closes the row in the final Else branch. Example: a Label
                ' followed by a TextBox gives one row holding both tags.
                If cw.Control.GetType Is GetType(Label) Then
                    sWriter.WriteLine("<tr><td valign=middle>")
                ElseIf cw.Control.GetType Is GetType(Button) Then
                    If icount = 1 Then
                        sWriter.WriteLine("<tr><td height =4></td></tr>")
                        sWriter.WriteLine("<tr><td>")
                    End If

                ElseIf cw.Control.GetType Is GetType(ListView) Then
                    sWriter.WriteLine("<tr><td>")
                Else
                End If

                ' WebControl is the type name ToWebControl set, so a renamed ComboBox writes
                ' <asp:DropDownList and a TextBox writes <asp:TextBox.
                sWriter.Write("<asp:{0} ", cw.WebControl)
                sWriter.Write(AddProperties(cw))
                sWriter.Write(" />")

                If cw.Control.GetType Is GetType(PictureBox) Then
                    ' The HTML file input's id is file plus the column name. That is also the name
                    ' of the HtmlInputFile field GenerateFields declares and of the input the
                    ' handlers read PostedFile from.
                    sWriter.WriteLine("<INPUT ID=""{0}"" NAME=""{1}"" TYPE=""FILE"" RUNAT=""SERVER"" >", "file" & cw.DBField.COLUMN_NAME, "file" & cw.DBField.COLUMN_NAME)
                End If

                If cw.Control.GetType Is GetType(Label) Then

                ElseIf cw.Control.GetType Is GetType(Button) Then
                    If icount = 4 Then
                        sWriter.WriteLine("</td></tr>")
                    End If
                    icount = icount + 1

                ElseIf cw.Control.GetType Is GetType(ListView) Then
                    ' The grid closes its own row and adds a 4-pixel spacer row below it.
                    sWriter.WriteLine("</td></tr>")
                    sWriter.WriteLine("<tr><td height =4></td></tr>")
                Else
                    sWriter.WriteLine("</td></tr>")
                End If

            Next

            .WriteLine("</table>")

            .WriteLine("</form>")

            .WriteLine("</div>")

            .WriteLine("</body></html>")

            .Close()

        End With

        sWriter = Nothing

    End Sub
    ''' <summary>
    ''' Maps each Windows Forms control to its web control type name and renames the grid,
    ''' drop-downs and pictures. The renaming changes the Name of the wrapped control itself, so
    ''' every later generator sees the new names. The Case Else keeps the Windows Forms type name,
    ''' which also names a web control for types such as Label, Button, TextBox and CheckBox.
    ''' </summary>
    Private Sub ToWebControl()

        Dim cw As ControlWrapper

        For Each cw In Me.Controls

            Select Case cw.Control.GetType.Name

                Case GetType(ListView).Name
                    cw.WebControl = GetType(System.Web.UI.WebControls.DataGrid).Name
                    ' The grid is always named dgData, the name every generated grid statement
                    ' uses, so one form holds one grid.
                    cw.Control.Name = "dgData"
                Case GetType(ComboBox).Name
                    cw.WebControl = GetType(System.Web.UI.WebControls.DropDownList).Name
                    ' Drop-downs and pictures take their names from the bound column, so they need
                    ' a DBField. Column CustomerID gives ddlCustomerID, and column Photo gives
                    ' imgPhoto.
                    cw.Control.Name = "ddl" & cw.DBField.COLUMN_NAME
                Case GetType(PictureBox).Name
                    cw.WebControl = GetType(System.Web.UI.WebControls.Image).Name
                    cw.Control.Name = "img" & cw.DBField.COLUMN_NAME
                Case Else
                    cw.WebControl = cw.Control.GetType.Name
            End Select


        Next


    End Sub


    ''' <summary>
    ''' Adds a catch clause of the given type and variable name that writes the exception's Message
    ''' to the response. The written statement reads a variable called ex, and every caller passes
    ''' "ex", so the catch variable and the statement agree.
    ''' </summary>
    Private Function CatchException(ByRef tryblock As CodeTryCatchFinallyStatement, ByVal exception As String, ByVal exceptionType As Type)
        Dim catch1 As New CodeCatchClause(exception, New  _
            CodeTypeReference(exceptionType))

        catch1.Statements.Add( _
                New CodeMethodInvokeExpression( _
                    New CodeMethodReferenceExpression( _
                             New CodeTypeReferenceExpression("Response"), _
                             "Write"), _
                         New CodeExpression() { _
                             New CodePropertyReferenceExpression( _
                                New CodeVariableReferenceExpression( _
                                   "ex"), _
                                "Message")}))

        tryblock.CatchClauses.Add(catch1)

    End Function

    ''' <summary>
    ''' Builds UnLockControls(unlock), which sets Enabled on every bound control except Guid and
    ''' identity fields, and shows or hides each picture's file input, so a locked form offers no
    ''' upload. PopulateForm calls it with False and RefreshForm with True. A key text box's
    ''' ReadOnly setting is left as PopulateForm or RefreshForm set it.
    ''' </summary>
    Private Sub method_UnLockControls(ByVal windowform As CodeTypeDeclaration)
        Dim method As New CodeMemberMethod

        With method
            .Attributes = MemberAttributes.Private
            .Name = "UnLockControls"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(Boolean), "unlock"))


            Dim cw As ControlWrapper
            For Each cw In m_colControls
                If Not cw.DBField Is Nothing AndAlso Not cw.DBField.CLRType Is GetType(Guid) AndAlso Not cw.DBField.IS_IDENTITY Then

                    .Statements.Add(New CodeAssignStatement( _
                                      New CodePropertyReferenceExpression( _
                                            New CodeVariableReferenceExpression(cw.Control.Name), "Enabled"), _
                                            New CodeVariableReferenceExpression("unlock")))
                    If cw.Control.GetType Is GetType(PictureBox) Then

                        ' The file input is named file plus the column name, matching the field
                        ' from GenerateFields. A control with Visible False is not rendered, so
                        ' the upload box disappears from the page.
                        .Statements.Add(New CodeAssignStatement( _
                                          New CodePropertyReferenceExpression( _
                                                New CodeVariableReferenceExpression("file" & cw.DBField.COLUMN_NAME), "Visible"), _
                                                New CodeVariableReferenceExpression("unlock")))
                    End If

                End If
            Next

        End With

        windowform.Members.Add(method)

        method = Nothing

    End Sub
    ''' <summary>
    ''' Builds dgData_ItemDataBound, which hides the grid cells listed in HideColumnsNewIndex for
    ''' every item bound, header and footer included, so whole columns disappear. The list is split
    ''' on | and each part is parsed as an Integer during generation, so 0|3 writes two statements
    ''' hiding Cells(0) and Cells(3). A part that is not a number makes Integer.Parse throw here.
    ''' With an empty list the method is still generated, with no body, because OnInit attaches it.
    ''' </summary>
    Private Sub method_dgData_ItemDataBound(ByRef typeDeclaration As CodeTypeDeclaration)

        Dim method As CodeMemberMethod = New CodeMemberMethod

        With method
            .Name = "dgData_ItemDataBound"
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "source"))
            .Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Web.UI.WebControls.DataGridItemEventArgs), "e"))

        End With

        With method.Statements

            If CommonProperty.HideColumnsNewIndex <> "" Then

                Dim column As String

                For Each column In CommonProperty.HideColumnsNewIndex.Split("|"c)
                    .Add(New CodeAssignStatement( _
                        New CodePropertyReferenceExpression( _
                            New CodeArrayIndexerExpression( _
                                New CodePropertyReferenceExpression( _
                                    New CodePropertyReferenceExpression( _
                                        New CodeVariableReferenceExpression("e"), "Item"), _
                                    "Cells"), _
                                New CodePrimitiveExpression(Integer.Parse(column))), _
                            "Visible"), _
                        New CodePrimitiveExpression(False)))
                Next

            End If
        End With

        typeDeclaration.Members.Add(method)

    End Sub

End Class
