' Plain snapshot of Word font settings that WordHelper fills from a Word Font and later writes
' back to one. Integer fields hold Word's numeric flag values exactly as they were read, and the
' enum fields use Word's own types, so a round trip copies the values unchanged.
Friend Class FontData
	Public Name As String
	Public AllCaps As Integer
	Public Animation As Microsoft.Office.Interop.Word.WdAnimation
	Public Bold As Integer
	Public Color As Microsoft.Office.Interop.Word.WdColor
	Public ColorIndex As Microsoft.Office.Interop.Word.WdColorIndex
	Public Emboss As Integer
	Public Engrave As Integer
	Public Italic As Integer
	Public Position As Integer
	''' <summary>
	''' Size in points; SetFontData refuses to apply a snapshot whose size is above 200 or below
	''' 0.
	''' </summary>
	Public Size As Single
	Public Shadow As Integer
	Public SmallCaps As Integer
	Public Spacing As Single
	Public StrikeThrough As Integer
	Public Subscript As Integer
	Public Superscript As Integer
	Public Underline As Microsoft.Office.Interop.Word.WdUnderline
	Public UnderlineColor As Microsoft.Office.Interop.Word.WdColor
	Public Scaling As Integer

	''' <summary> Returns the font description as string </summary>
	''' <returns>"Font: name:'...', size:..."</returns>
	Public Overrides Function ToString() As String
		' Lists every field, with the name first and the size second, which differs from the
		' declaration order; SetSelectionFont writes this text to its log line.
		Return String.Format("Font: name:'{0}', size:{1}, allcaps:{2}, animation:{3}, bold:{4}, color:{5}, colorindex:{6}, " & _
			"emboss:{7}, engrave:{8}, italic:{9}, position:{10}, shadow:{11}, smallcaps:{12}, spacing:{13}, strikethrough:{14}, " & _
			"subscript:{15}, superscript:{16}, underline:{17}, underlinecolor:{18}, scaling:{19}", _
			Me.Name, Me.Size, Me.AllCaps, Me.Animation, Me.Bold, Me.Color, Me.ColorIndex, Me.Emboss, Me.Engrave, Me.Italic, _
			Me.Position, Me.Shadow, Me.SmallCaps, Me.Spacing, Me.StrikeThrough, Me.Subscript, Me.Superscript, Me.Underline, _
			Me.UnderlineColor, Me.Scaling)
	End Function
End Class
