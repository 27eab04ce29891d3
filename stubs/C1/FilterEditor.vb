' Stand-in for ComponentOne's grid filter dialog: a real WinForms form holding just the controls,
' by name, that plan 计划1 (part 004) translates, with their English texts.
Imports System.Windows.Forms

Namespace C1.Win.C1FlexGrid
    Public Class FilterEditorForm
        Inherits Form

        Public Sub New()
            Name = "FilterEditorForm"
            Me.Text = "Filter"
            Dim column As New UserControl With {.Name = "ColumnFilterEditor", .Dock = DockStyle.Fill}
            Dim condition As New UserControl With {.Name = "_conditionFilterEditor", .Dock = DockStyle.Fill}
            Dim ops = {"(Not Set)", "Equals", "Does Not Equals", "Is Greater than", "Is Less than", "Is Greater than or Equal to",
                       "Is Less than or Equal to", "Contains", "Does Not Contain", "Begins with", "Ends with"}
            condition.Controls.Add(New Label With {.Name = "_label", .Text = "Show rows where value"})
            condition.Controls.Add(New RadioButton With {.Name = "_btnOr", .Text = "Or"})
            condition.Controls.Add(New RadioButton With {.Name = "_btnAnd", .Text = "And"})
            For Each n In {"_cmbOp1", "_cmbOp2"}
                Dim cmb As New ComboBox With {.Name = n, .DropDownStyle = ComboBoxStyle.DropDownList}
                cmb.Items.AddRange(ops)
                condition.Controls.Add(cmb)
            Next
            column.Controls.Add(condition)
            Controls.Add(column)
            ' None of these buttons or menu items has a click handler, so Apply, Clear and Cancel
            ' change nothing here, unlike ComponentOne's filter editor, which applies, clears or
            ' discards the column filter.
            Dim strip As New ToolStrip With {.Name = "_toolStrip"}
            For Each b In {({"_btnCancel", "Cancel"}), ({"_btnClearFilter", "Clear"}), ({"_btnApplyFilter", "Apply"})}
                strip.Items.Add(New ToolStripButton(b(1)) With {.Name = b(0)})
            Next
            For Each b In {({"_btnTextFilter", "Text Filter"}), ({"_btnDateTimeFilter", "Date/Time Filter"}), ({"_btnNumericFilter", "Numeric Filter"}), ({"_btnValueFilter", "Value Filter"})}
                strip.Items.Add(New ToolStripSplitButton(b(1)) With {.Name = b(0)})
            Next
            Dim text = CType(strip.Items("_btnTextFilter"), ToolStripSplitButton)
            For Each m In {"Equals", "DoesNotEqual", "BeginsWith", "EndsWith", "Contains", "DoesNotContain", "GreaterThan",
                           "GreaterThanOrEqualTo", "LessThan", "LessThanOrEqualTo", "Between"}
                text.DropDownItems.Add(New ToolStripMenuItem(m) With {.Name = "_mnu" & m})
            Next
            Controls.Add(strip)
        End Sub
    End Class
End Namespace
