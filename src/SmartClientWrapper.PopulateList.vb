' Builds, through CodeDom, a PopulateList method for a generated Windows Forms client. When that
' method runs, it loads records through the configured data-access class into ds and _ds. It then
' rebuilds the lvwData columns from the first table of ds, adds one list item per row, and sets
' the configured hidden columns to zero width. method_PopulateList adds the statements in the
' order they must run, reading the data-access class name, target language and hidden column
' indexes from CommonProperty. The generated statements assign ds, _ds and lvwData without
' declaring them, so the class that receives this method must provide them.
Option Strict On

Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic
Imports System.Web.UI

Partial Public NotInheritable Class SmartClientWrapper

#Region " Methods "

#Region " Private Methods "

    ''' <summary>
    ''' Returns a fresh CodeMemberMethod on each call; only its name and statements are set here, so
    ''' its return type and access stay at their CodeDom defaults.
    ''' </summary>
    Private Function method_PopulateList() As CodeDom.CodeMemberMethod

        Dim _CodeMemberMethod As New CodeMemberMethod

        With _CodeMemberMethod
            ' Generated code that calls this method must use exactly this name.
            .Name = "PopulateList"

            ' Declares and creates a local of the data-access type, named by prefixing the class
            ' name with obj_; a DALClassName of Customer gives obj_Customer, and every later
            ' reference must build the same string.
            .Statements.Add( _
                New CodeVariableDeclarationStatement( _
                Me.CommonProperty.DALClassName, _
                "obj_" & Me.CommonProperty.DALClassName, _
                New CodeObjectCreateExpression( _
                New CodeTypeReference( _
                Me.CommonProperty.DALClassName))))

            ' The first GetRecords call passes True and an empty string and fills ds, the dataset
            ' that every loop below reads.
            .Statements.Add( _
            New CodeAssignStatement( _
            New CodeVariableReferenceExpression("ds"), _
            New CodeMethodInvokeExpression( _
            New CodeMethodReferenceExpression( _
            New CodeVariableReferenceExpression( _
            "obj_" & Me.CommonProperty.DALClassName), "GetRecords"), _
            New CodeExpression() {New CodePrimitiveExpression(True), _
                New CodePrimitiveExpression(String.Empty)})))

            ' The second call on the same object passes False instead and stores its result in
            ' _ds.
            .Statements.Add( _
            New CodeAssignStatement( _
            New CodeVariableReferenceExpression("_ds"), _
            New CodeMethodInvokeExpression( _
            New CodeMethodReferenceExpression( _
            New CodeVariableReferenceExpression( _
            "obj_" & Me.CommonProperty.DALClassName), "GetRecords"), _
            New CodeExpression() {New CodePrimitiveExpression(False), _
                New CodePrimitiveExpression(String.Empty)})))

            ' Releases the data-access reference once both results are held, so both GetRecords
            ' statements must stay above this one.
            .Statements.Add( _
            New CodeAssignStatement( _
            New CodeVariableReferenceExpression( _
            "obj_" & Me.CommonProperty.DALClassName), _
            New CodePrimitiveExpression(Nothing)))

            ' Hides the list and shows the wait cursor while it is rebuilt; the last two
            ' statements of the method undo both, so the pairs must be kept together.
            .Statements.Add( _
            New CodeAssignStatement( _
            New CodePropertyReferenceExpression( _
            New CodeVariableReferenceExpression("lvwData"), "Visible"), _
            New CodePrimitiveExpression(False)))

            .Statements.Add( _
            New CodeAssignStatement( _
            New CodePropertyReferenceExpression( _
            New CodeTypeReferenceExpression("Cursor"), "Current"), _
            New CodePropertyReferenceExpression( _
            New CodeTypeReferenceExpression("Cursors"), "WaitCursor")))

            ' Clears the existing headers so that running the generated method again does not
            ' append a second set of columns.
            .Statements.Add( _
            New CodeMethodInvokeExpression( _
            New CodeMethodReferenceExpression( _
            New CodePropertyReferenceExpression( _
            New CodeVariableReferenceExpression("lvwData"), "Columns"), "Clear")))

            ' The loop locals are declared once, up front: i serves both the column loop and the
            ' row loop, which run one after the other, and j counts columns inside the row loop.
            .Statements.Add(New CodeVariableDeclarationStatement( _
                GetType(DataColumn), "obj_dataColumn"))
            .Statements.Add(New CodeVariableDeclarationStatement( _
                GetType(Integer), "i"))

            .Statements.Add(New CodeVariableDeclarationStatement( _
                GetType(Integer), "j"))

            ' add column, set column header
            Dim codeInside_For_Column As New CodeIterationStatement

            With codeInside_For_Column
                .InitStatement = New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("i"), _
                    New CodePrimitiveExpression(0))

                ' Runs i from 0 while it is below the column count of ds.Tables(0), so a table
                ' with no columns adds no headers; a dataset with no tables fails on the index.
                .TestExpression = New CodeBinaryOperatorExpression( _
                    New CodeVariableReferenceExpression("i"), _
                    CodeBinaryOperatorType.LessThan, _
                    New CodePropertyReferenceExpression( _
                    New CodeArrayIndexerExpression( _
                    New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression("ds"), "Tables"), _
                    New CodeExpression() { _
                        New CodePrimitiveExpression(0)}), _
                "Columns.Count"))

                .IncrementStatement = _
                    New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("i"), _
                    New CodeBinaryOperatorExpression( _
                    New CodeVariableReferenceExpression("i"), _
                    CodeBinaryOperatorType.Add, _
                    New CodePrimitiveExpression(1)))

                ' Picks column i of the first table so that its ColumnName can label the header
                ' added next.
                .Statements.Add( _
                    New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("obj_dataColumn"), _
                    New CodeArrayIndexerExpression( _
                    New CodePropertyReferenceExpression( _
                    New CodeArrayIndexerExpression( _
                    New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression("ds"), "Tables"), _
                    New CodeExpression() {New CodePrimitiveExpression(0)}), _
                    "Columns"), _
                    New CodeExpression() {New CodeVariableReferenceExpression("i")})))

                ' Adds a header with the column name and width 100. The third argument comes out
                ' as the bare text 0, because it is built as a variable reference named 0 rather
                ' than as a primitive.
                .Statements.Add( _
                   New CodeMethodInvokeExpression( _
                   New CodeMethodReferenceExpression( _
                    New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression("lvwData"), "Columns"), _
                    "Add"), _
                    New CodeExpression() {New CodePropertyReferenceExpression( _
                New CodeVariableReferenceExpression("obj_dataColumn"), _
            "ColumnName"), _
        New CodePrimitiveExpression(100), _
            New CodeVariableReferenceExpression("0")}))

            End With

            .Statements.Add(codeInside_For_Column)

            ' Clearing the items sits in a try block so that a failure there does not stop the
            ' generated method; the catch clause holds no statements.
            Dim _CodeTryCatchFinallyStatement As New CodeTryCatchFinallyStatement

            _CodeTryCatchFinallyStatement.TryStatements.Add( _
                      New CodeMethodInvokeExpression( _
                      New CodeMethodReferenceExpression( _
                      New CodePropertyReferenceExpression( _
                      New CodeVariableReferenceExpression("lvwData"), "Items"), _
                      "Clear"), New CodeExpression() {}))

            ' VB output gets a catch clause named ex of type System.Exception; other languages get
            ' a CodeCatchClause built with no name or type.
            If Me.CommonProperty.Language = EnumLanguage.VBDotNet Then
                _CodeTryCatchFinallyStatement.CatchClauses.Add( _
                    New CodeCatchClause("ex", _
                    New CodeTypeReference( _
                    "System.Exception")))
            Else
                _CodeTryCatchFinallyStatement.CatchClauses.Add( _
                    New CodeCatchClause())
            End If

            .Statements.Add( _
                _CodeTryCatchFinallyStatement)

            Dim codeInside_For_Rows As New CodeIterationStatement

            With codeInside_For_Rows
                .InitStatement = New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("i"), _
                    New CodePrimitiveExpression(0))

                ' The outer loop makes one list item per row of ds.Tables(0), reusing i now that
                ' the column loop has finished.
                .TestExpression = New CodeBinaryOperatorExpression( _
                    New CodeVariableReferenceExpression("i"), _
                    CodeBinaryOperatorType.LessThan, _
                    New CodePropertyReferenceExpression( _
                    New CodeArrayIndexerExpression( _
                    New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression("ds"), _
                    "Tables"), New CodeExpression() { _
                        New CodePrimitiveExpression(0)}), _
                    "Rows.Count"))

                .IncrementStatement = _
                    New CodeAssignStatement( _
                    New CodeVariableReferenceExpression("i"), _
                    New CodeBinaryOperatorExpression( _
                        New CodeVariableReferenceExpression("i"), _
                        CodeBinaryOperatorType.Add, _
                        New CodePrimitiveExpression(1)))

                ' The ListViewItem is declared inside the row loop, so each row starts from an
                ' empty item.
                .Statements.Add(New CodeVariableDeclarationStatement( _
                    GetType(System.Windows.Forms.ListViewItem), "obj_ListviewItem", _
                    New CodeObjectCreateExpression(GetType(System.Windows.Forms.ListViewItem))))

                Dim codeInside_For_DataColumn As New CodeIterationStatement

                With codeInside_For_DataColumn
                    .InitStatement = New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("j"), _
                        New CodePrimitiveExpression(0))

                    ' The inner loop walks every column of the same table for the current row.
                    .TestExpression = New CodeBinaryOperatorExpression( _
                        New CodeVariableReferenceExpression("j"), _
                        CodeBinaryOperatorType.LessThan, _
                        New CodePropertyReferenceExpression( _
                        New CodeArrayIndexerExpression( _
                        New CodePropertyReferenceExpression( _
                        New CodeVariableReferenceExpression("ds"), _
                            "Tables"), _
                        New CodeExpression() {New CodePrimitiveExpression(0)}), _
                    "Columns.Count"))

                    .IncrementStatement = _
                        New CodeAssignStatement( _
                        New CodeVariableReferenceExpression("j"), _
                        New CodeBinaryOperatorExpression( _
                        New CodeVariableReferenceExpression("j"), _
                        CodeBinaryOperatorType.Add, _
                        New CodePrimitiveExpression(1)))

                    ' Fetches row i of the first table; because it is declared inside the inner
                    ' loop, the lookup repeats for every column of that row.
                    .Statements.Add(New CodeVariableDeclarationStatement(GetType(DataRow), "dr", New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ds"), "Tables"), New CodeExpression() {New CodePrimitiveExpression(0)}), "Rows"), New CodeExpression() {New CodeVariableReferenceExpression("i")})))

                    Dim _CodeConditionStatement As New CodeConditionStatement

                    With _CodeConditionStatement
                        ' Column 0 becomes the item text and every later column becomes a subitem,
                        ' matching the header order. For example, a row holding A, B and C gives
                        ' text A with subitems B and C under three headers.
                        .Condition = New CodeBinaryOperatorExpression( _
                            New CodeVariableReferenceExpression("j"), _
                            CodeBinaryOperatorType.ValueEquality, _
                            New CodePrimitiveExpression(0))

                        .TrueStatements.Add( _
                            New CodeAssignStatement( _
                            New CodePropertyReferenceExpression( _
                            New CodeVariableReferenceExpression("obj_ListviewItem"), _
                                "Text"), _
                            New CodeMethodInvokeExpression( _
                            New CodeMethodReferenceExpression( _
                            New CodeArrayIndexerExpression( _
                            New CodeVariableReferenceExpression("dr"), _
                            New CodeExpression() { _
                            New CodeVariableReferenceExpression("j")}), _
                            "ToString"))))

                        .FalseStatements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_ListviewItem"), "SubItems"), "Add"), New CodeExpression() {New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), New CodeExpression() {New CodeVariableReferenceExpression("j")}), "ToString"))}))

                    End With

                    .Statements.Add(_CodeConditionStatement)

                End With

                .Statements.Add(codeInside_For_DataColumn)

                ' The item is added to the list only after all its columns are set, once per row.
                .Statements.Add( _
               New CodeMethodInvokeExpression( _
               New CodeMethodReferenceExpression( _
               New CodePropertyReferenceExpression( _
               New CodeVariableReferenceExpression("lvwData"), "Items"), _
               "Add"), _
                New CodeExpression() {New CodeVariableReferenceExpression("obj_ListviewItem")}))

            End With

            .Statements.Add(codeInside_For_Rows)

            Dim hideColumn As Integer

            ' Each configured index emits one statement setting that column's width to 0, with the
            ' index written as a bare name through CStr. For example, HideColumns of 0 and 2 emits
            ' Columns(0).Width = 0 and Columns(2).Width = 0. These statements run after the
            ' headers are added, so each index must fall within the column count.
            For Each hideColumn In Me.CommonProperty.HideColumns
                .Statements.Add( _
                    New CodeAssignStatement( _
                    New CodePropertyReferenceExpression( _
                    New CodeArrayIndexerExpression( _
                    New CodePropertyReferenceExpression( _
                    New CodeVariableReferenceExpression("lvwData"), "Columns"), _
                    New CodeExpression() { _
                        New CodeVariableReferenceExpression(CStr(hideColumn))}), _
                    "Width"), New CodePrimitiveExpression(0)))
            Next

            ' Shows the list and restores the default cursor, closing the pair opened before the
            ' columns were cleared.
            .Statements.Add( _
               New CodeAssignStatement( _
               New CodePropertyReferenceExpression( _
               New CodeVariableReferenceExpression("lvwData"), "Visible"), _
               New CodePrimitiveExpression(True)))

            .Statements.Add( _
                   New CodeAssignStatement( _
            New CodePropertyReferenceExpression( _
                New CodeTypeReferenceExpression("Cursor"), "Current"), _
                    New CodePropertyReferenceExpression( _
                    New CodeTypeReferenceExpression("Cursors"), "Default")))

        End With

        Return _CodeMemberMethod

    End Function

#End Region

#End Region

End Class
