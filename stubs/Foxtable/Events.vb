' Stand-in for the host program's event arguments, handed to the project's handlers.
Imports SD = System.Data

Namespace Foxtable

    Public Class ControlEventArgs
        Public ReadOnly Property Form As Form
        Public ReadOnly Property Sender As Object
        ''' <summary>Set in Validating to keep the focus on the control.</summary>
        Public Property Cancel As Boolean

        Friend Sub New(form As Form, sender As Object)
            Me.Form = form
            Me.Sender = sender
        End Sub
    End Class

    Public Class FormEventArgs
        Public ReadOnly Property Form As Form

        Friend Sub New(form As Form)
            Me.Form = form
        End Sub
    End Class

    Public Class DataRowEventArgs
        Public ReadOnly Property DataTable As DataTable
        Public ReadOnly Property DataRow As DataRow

        Friend Sub New(table As DataTable, row As SD.DataRow)
            DataTable = table
            DataRow = New Row(table, row)
        End Sub
    End Class

    Public Class DataColEventArgs
        Inherits DataRowEventArgs
        Public ReadOnly Property DataCol As DataCol
        ''' <summary>
        ''' Only the value after the change is given; the host's DataColChanged arguments also carry
        ''' OldValue, which this stub lacks.
        ''' </summary>
        Public ReadOnly Property NewValue As Object

        Friend Sub New(table As DataTable, row As SD.DataRow, col As SD.DataColumn)
            MyBase.New(table, row)
            DataCol = New DataCol(col)
            NewValue = DataTable.ToHost(row(col))
        End Sub
    End Class

    Public Class RibbonButtonEventArgs
    End Class

    Public Class RibbonTabEventArgs
    End Class

End Namespace
