' Builds CodeDOM methods for a generated form class: a static Main that runs the form, handlers
' for the input panel and the vertical scroll bar, an image-browse Click handler and an
' UnLockControls method. The functions return their CodeMemberMethod for the caller to place,
' while method_UnLockControls adds its method to the given type declaration itself. The generated
' bodies refer to controls by fixed names such as InputPanel1, vScroll1 and Panel1, so the
' generated form must declare members with those names for its code to compile.
Imports System.CodeDom

Partial Public NotInheritable Class SmartClientWrapper

	Private Function method_entrypoint() As CodeMemberMethod

		method_entrypoint = New CodeMemberMethod
		With method_entrypoint
			.Name = "Main"
			' Only the Static flag is set; the body constructs the class named by
			' CommonProperty.FormName and passes it to Application.Run, which is emitted by bare
			' name and so must resolve through the generated file's imports.
			.Attributes = MemberAttributes.Static
				
			With .Statements
				.Add(New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeTypeReferenceExpression("Application"), "Run"), _
					New CodeObjectCreateExpression(New CodeTypeReference(CommonProperty.FormName))))
			End With
		End With
		Return method_entrypoint
	End Function

	Private Function method_InputPanel1_EnabledChanged() As CodeMemberMethod
		method_InputPanel1_EnabledChanged = New CodeMemberMethod
		With method_InputPanel1_EnabledChanged
			.Name = "InputPanel1_EnabledChanged"
			.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
			.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))
			Dim conditionstatement As New CodeConditionStatement
			With conditionstatement
				' The emitted handler tests InputPanel1.Enabled = True and sets vScroll1.Height to
				' 180 when enabled, or back to 264 when not.
				.Condition = New CodeBinaryOperatorExpression( _
					New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("InputPanel1"), "Enabled"), _
					CodeBinaryOperatorType.ValueEquality, _
					New CodePrimitiveExpression(True))
				.TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("vScroll1"), "Height"),  _
					New CodePrimitiveExpression(180)))

				.FalseStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("vScroll1"), "Height"),  _
					New CodePrimitiveExpression(264)))

			End With
			.Statements.Add(conditionstatement)

		End With
		Return method_InputPanel1_EnabledChanged
	End Function


	Private Function method_vScroll1_ValueChanged() As CodeMemberMethod
		method_vScroll1_ValueChanged = New CodeMemberMethod
		With method_vScroll1_ValueChanged
			.Name = "vScroll1_ValueChanged"
			.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
			.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))
			Dim conditionstatement As New CodeConditionStatement
			With conditionstatement
				' The branch picks the multiplier that turns the scroll position into a panel
				' offset, and both branches negate it so the panel moves upward as the value
				' grows.
				.Condition = New CodeBinaryOperatorExpression( _
					New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("InputPanel1"), "Enabled"), _
					CodeBinaryOperatorType.ValueEquality, _
					New CodePrimitiveExpression(True))
				' Emits Panel1.Top = -1 * (vScroll1.Value * 3) when the input panel is enabled;
				' for example a Value of 10 gives Top = -30, while the false branch below gives
				' -20.
				.TrueStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("Panel1"), "Top"), _
						New CodeBinaryOperatorExpression(New CodePrimitiveExpression(-1), CodeBinaryOperatorType.Multiply, _
						New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("vScroll1"), "Value"), CodeBinaryOperatorType.Multiply, _
						New CodePrimitiveExpression(3)))))

				.FalseStatements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("Panel1"), "Top"), _
					New CodeBinaryOperatorExpression(New CodePrimitiveExpression(-1), CodeBinaryOperatorType.Multiply, _
					New CodeBinaryOperatorExpression(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("vScroll1"), "Value"), CodeBinaryOperatorType.Multiply, _
					New CodePrimitiveExpression(2)))))


			End With
			.Statements.Add(conditionstatement)

		End With
		Return method_vScroll1_ValueChanged
	End Function


	''' <summary>
	''' Get the browse Image main Click method.
	''' </summary>
	Private Function method_BrowseImage(ByVal picturebox As String, ByVal browsebutton As String) As CodeMemberMethod
		method_browseimage = New CodeMemberMethod
		With method_browseimage
			' The handler name is derived from the button name, so "btnPhoto" becomes
			' "btnPhoto_Click"; no event wiring is emitted here.
			.Name = browsebutton + "_Click"
			.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Object), "sender"))
			.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.EventArgs), "e"))

			Dim _dalclassvariable As String = "obj_" & CommonProperty.DALClassName

			With .Statements

				'create new objects
				.Add(New CodeVariableDeclarationStatement(GetType(System.Windows.Forms.OpenFileDialog), "OpenFileDialog1", New CodeObjectCreateExpression(GetType(System.Windows.Forms.OpenFileDialog))))

				' The filter string holds three description and pattern pairs, and FilterIndex 1
				' preselects the first, JPEGs.
				.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), "Filter"), _
					New CodePrimitiveExpression("JPEGs|*.jpg|Bitmaps|*.bmp|GIFs|*.gif")))

				.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), "FilterIndex"),  _
					New CodePrimitiveExpression(1)))


				'If Statement : the dialog returns OK
				Dim ifFileChosen As New CodeConditionStatement
				With ifFileChosen
					' DialogResult.OK is emitted as a plain name and resolves in the generated
					' code; any other dialog result leaves the picture box unchanged.
					.Condition = New CodeBinaryOperatorExpression( _
						New CodeMethodInvokeExpression(New CodeMethodReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), "ShowDialog")), CodeBinaryOperatorType.ValueEquality, _
						New CodeVariableReferenceExpression("DialogResult.OK"))

					With .TrueStatements

						' The picturebox argument is a control name, not an object, and the
						' emitted code builds a Bitmap from the chosen file path before centring
						' it.
						.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(picturebox), "Image"), New CodeObjectCreateExpression(GetType(System.Drawing.Bitmap), New CodePropertyReferenceExpression(New CodeVariableReferenceExpression("OpenFileDialog1"), "FileName"))))

						.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(picturebox), "SizeMode"),  _
							New CodeVariableReferenceExpression("PictureBoxSizeMode.CenterImage")))
					End With
				End With

				.Add(ifFileChosen)
			End With
		End With

		Return method_browseimage

	End Function

	''' <summary>
	''' Unlock all controls when new clicked
	''' </summary>
	Private Sub method_UnLockControls(ByVal windowform As CodeTypeDeclaration)
		Dim method_unlockcontrols As New CodeMemberMethod
		With method_unlockcontrols

			.Attributes = MemberAttributes.Private
			.Name = "UnLockControls"
			' The single Boolean parameter is copied into Enabled of every qualifying control, so
			' one method both locks and unlocks.
			.Parameters.Add(New CodeParameterDeclarationExpression(GetType(System.Boolean), "unlock"))

			Dim _controlwrapper As ControlWrapper

			' One assignment is emitted per control whose DBField exists, is not of CLR type Guid
			' and is not an identity column; controls without a DBField are skipped, and if none
			' qualify the method body is empty.
			For Each _controlwrapper In m_colControls

				'we should not change the state for identity control or guid control
				If (_controlwrapper.DBField IsNot Nothing) Then

					If (_controlwrapper.DBField.CLRType IsNot GetType(Guid)) Then
						If (_controlwrapper.DBField.IS_IDENTITY = False) Then
							.Statements.Add(New CodeAssignStatement(New CodePropertyReferenceExpression(New CodeVariableReferenceExpression(_controlwrapper.Control.Name), "Enabled"),  _
																	New CodeVariableReferenceExpression("unlock")))
						End If
					End If
				End If
			Next

		End With
		' Unlike the functions above, this method is attached directly to the supplied type
		' declaration, so calling it twice would add two UnLockControls members.
		windowform.Members.Add(method_unlockcontrols)
	End Sub

End Class
