' Builds, as a CodeDom method, a PopulateList routine for a generated form that loads records into
' the lvwData list view. The generated routine creates an instance of the class named by
' CommonProperty.DALClassName and stores two GetRecords results in ds and _ds. It then clears
' lvwData and adds one header per column of ds.Tables(0) and one item per row. Finally it zeroes
' the widths of the columns listed in CommonProperty.HideColumns. The emitted code uses ds, _ds
' and lvwData without declaring them, so the generated class must already declare those three
' names.
Option Strict On
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports Microsoft.CSharp

Partial Public NotInheritable Class WindowFormWrapper

    Private Function method_PopulateList() As CodeMemberMethod
        ' No return type is set, and CodeMemberMethod defaults to void, so the generated routine
        ' returns nothing.
        Dim memberMethod As New CodeMemberMethod()

        ' Statements are emitted in the order they are added, so the data fetch comes before the
        ' clears, and the clears come before the column and row loops.
        With memberMethod
            .Name = "PopulateList"

            'Dim obj_Data as new Data
            .Statements.Add(New CodeVariableDeclarationStatement(CommonProperty.DALClassName, "obj_" & CommonProperty.DALClassName, New CodeObjectCreateExpression(New CodeTypeReference(CommonProperty.DALClassName))))

            'ds = obj_Data.GetRecords(True, "")
            .Statements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("ds"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("obj_" & CommonProperty.DALClassName), "GetRecords"), New CodePrimitiveExpression(True), New CodePrimitiveExpression(String.Empty))))
            '_ds = obj_Data.GetRecords(False, "")
            .Statements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("_ds"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("obj_" & CommonProperty.DALClassName), "GetRecords"), New CodePrimitiveExpression(False), New CodePrimitiveExpression(String.Empty))))

            'obj_Data = Nothing
            .Statements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_" & CommonProperty.DALClassName), New CodePrimitiveExpression(Nothing)))

            'Me.lvwData.Columns.Clear()
            .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("lvwData"), "Columns"), "Clear")))
            'Me.lvwData.Items.Clear()
            .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("lvwData"), "Items"), "Clear")))

            'Dim obj_Column As DataColumn
            .Statements.Add(New CodeVariableDeclarationStatement(GetType(DataColumn), "obj_dataColumn"))

            'Dim i As Integer
            .Statements.Add(New CodeVariableDeclarationStatement(GetType(Integer), "i"))

            'Dim j As Integer
            .Statements.Add(New CodeVariableDeclarationStatement(GetType(Integer), "j"))

            'For i = 0 To ds.Tables(0).Columns.Count - 1
            'Next
            Dim codeInside_For_Column As New CodeIterationStatement
            ' Builds the header loop, which adds one list view column for each DataColumn in
            ' ds.Tables(0).
            With codeInside_For_Column
                ' The loop counter i is declared once above and shared with the row loop further
                ' down.
                .InitStatement = New CodeAssignStatement(New CodeVariableReferenceExpression("i"), New CodePrimitiveExpression(0))
                ' The dotted name "Columns.Count" is passed as a single property name and is
                ' written out as is, which yields ds.Tables(0).Columns.Count in the emitted test.
                .TestExpression = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("i"), CodeBinaryOperatorType.LessThan, New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ds"), "Tables"), New CodePrimitiveExpression(0)), "Columns.Count"))
                ' CodeDom has no increment operator, so the step is written as i = i + 1.
                .IncrementStatement = New CodeAssignStatement(New CodeVariableReferenceExpression("i"), New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("i"), CodeBinaryOperatorType.Add, New CodePrimitiveExpression(1)))

                'obj_Column = ds.Tables(0).Columns(i)
                .Statements.Add(New CodeAssignStatement(New CodeVariableReferenceExpression("obj_dataColumn"), New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ds"), "Tables"), New CodePrimitiveExpression(0)), "Columns"), New CodeVariableReferenceExpression("i"))))

                'Me.lvwData.Columns.Add(obj_Column.ColumnName, 100, 0)
                .Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("lvwData"), "Columns"), "Add"), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_dataColumn"), "ColumnName"), New CodePrimitiveExpression(100), New CodeVariableReferenceExpression("0")))

            End With
            ' Added after the Clear calls, so each call rebuilds the headers from scratch instead
            ' of appending to earlier ones.
            .Statements.Add(codeInside_For_Column)

            'For i = 0 to ds.Tables(0).Rows.Count - 1
            'Next
            Dim codeInside_For_Rows As New CodeIterationStatement
            ' Builds the row loop, which reuses i for the row index; this is possible because the
            ' column loop has finished before this loop starts.
            With codeInside_For_Rows
                ' Resets i to 0, since the column loop leaves it equal to the column count.
                .InitStatement = New CodeAssignStatement(New CodeVariableReferenceExpression("i"), New CodePrimitiveExpression(0))
                ' Bounds the row loop by ds.Tables(0).Rows.Count, written through the same
                ' dotted-name technique as the column test.
                .TestExpression = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("i"), CodeBinaryOperatorType.LessThan, New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ds"), "Tables"), New CodePrimitiveExpression(0)), "Rows.Count"))
                .IncrementStatement = New CodeAssignStatement(New CodeVariableReferenceExpression("i"), New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("i"), CodeBinaryOperatorType.Add, New CodePrimitiveExpression(1)))

                'Dim obj_Listviewitem as new listviewitem
                .Statements.Add(New CodeVariableDeclarationStatement(GetType(Windows.Forms.ListViewItem), "obj_ListviewItem", New CodeObjectCreateExpression(GetType(Windows.Forms.ListViewItem))))

                'For j = 0 to ds.Tables(0).Columns.Count - 1
                'next
                Dim codeInside_For_DataColumn As New CodeIterationStatement
                ' The inner loop uses j so that i keeps the current row index, and it runs once
                ' per column to fill the item created for this row.
                With codeInside_For_DataColumn
                    .InitStatement = New CodeAssignStatement(New CodeVariableReferenceExpression("j"), New CodePrimitiveExpression(0))
                    .TestExpression = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("j"), CodeBinaryOperatorType.LessThan, New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ds"), "Tables"), New CodePrimitiveExpression(0)), "Columns.Count"))
                    .IncrementStatement = New CodeAssignStatement(New CodeVariableReferenceExpression("j"), New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("j"), CodeBinaryOperatorType.Add, New CodePrimitiveExpression(1)))

                    'Dim dr As DataRow = ds.Tables(0).Rows(i)
                    .Statements.Add(New CodeVariableDeclarationStatement(GetType(DataRow), "dr", New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("ds"), "Tables"), New CodePrimitiveExpression(0)), "Rows"), New CodeVariableReferenceExpression("i"))))

                    ' The first cell becomes the item's own text and every later cell becomes a
                    ' subitem. This keeps one cell per header. For example, a row ("7", "Ann",
                    ' "x") gives Text "7" and subitems "Ann" and "x", which match three headers.
                    Dim codeCondition As New CodeConditionStatement
                    With codeCondition
                        ' ValueEquality emits the language's equality comparison, so the test is j
                        ' = 0.
                        .Condition = New CodeBinaryOperatorExpression(New CodeVariableReferenceExpression("j"), CodeBinaryOperatorType.ValueEquality, New CodePrimitiveExpression(0))

                        'obj_Listitem.Text = dr(j).tostring
                        .TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_ListviewItem"), "Text"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), New CodeVariableReferenceExpression("j")), "ToString"))))

                        'obj_Listitem.subitems.add(dr(j).ToString)
                        .FalseStatements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("obj_ListviewItem"), "SubItems"), "Add"), New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeArrayIndexerExpression(New CodeVariableReferenceExpression("dr"), New CodeVariableReferenceExpression("j")), "ToString"))))
                    End With
                    ' The condition goes after the dr declaration inside the inner loop body, so
                    ' dr(j) refers to the current row.
                    .Statements.Add(codeCondition)
                End With
                ' The nested loop is attached only after it is fully built, and it follows the
                ' item declaration, so each row fills a fresh ListViewItem.
                codeInside_For_Rows.Statements.Add(codeInside_For_DataColumn)

                'Me.lvwData.Items.Add(obj_listviewitem)
                codeInside_For_Rows.Statements.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("lvwData"), "Items"), "Add"), New CodeVariableReferenceExpression("obj_ListviewItem")))
            End With
            ' Each row's item is added to lvwData only after all of its cells are filled, because
            ' the Add call follows the inner loop.
            .Statements.Add(codeInside_For_Rows)

            ' This loop runs at generation time, so the hidden indexes are fixed into the emitted
            ' code as literal statements. For example, HideColumns {0, 3} emits
            ' lvwData.Columns(0).Width = 0 and lvwData.Columns(3).Width = 0. These statements come
            ' after the header loop, so the columns exist by the time they run.
            For Each hideColumn As Integer In CommonProperty.HideColumns
                'Me.InputListView.Columns(n).Width = 0
                .Statements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeArrayIndexerExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("lvwData"), "Columns"), New CodeVariableReferenceExpression(CStr(hideColumn))), "Width"), New CodePrimitiveExpression(0)))
            Next
        End With

        ' The caller receives a method object that is not yet attached to any type.
        Return memberMethod
    End Function

End Class
