' Declares the form's NumericUpDown field, exposed so Handles clauses can bind its events.
Imports System.Threading

Namespace TorreRio
Partial Public Class TorreRioClass
    Inherits System.Windows.Forms.Form

#Region "Menus"

    ''' <summary>
    ''' Public, so code outside the form can reach it.
    ''' </summary>
    Public WithEvents updnOrientation As System.Windows.Forms.NumericUpDown
#End Region

End Class

End Namespace
