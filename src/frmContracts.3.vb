' Declares six combo-box controls on the form, exposed WithEvents, and an integer mode property
' whose value is kept as text.
Partial Public Class frmContracts
    Inherits System.Windows.Forms.Form

    Public WithEvents cmbox_Вкладки_2 As System.Windows.Forms.ComboBox
    Public WithEvents cmbox_ПравоПользования As System.Windows.Forms.ComboBox
    Public WithEvents cmbox_Лесничество As System.Windows.Forms.ComboBox
    Public WithEvents cmbox_Вкладки_16 As System.Windows.Forms.ComboBox
    Public WithEvents cmbox_Вкладки_8 As System.Windows.Forms.ComboBox
    Public WithEvents cmbox_Вкладки_14 As System.Windows.Forms.ComboBox

    ''' <summary>
    ''' Set stores CStr(value) in modeForm_ and Get converts it back with CInt, so 3 is held as "3"
    ''' and read back as 3.
    ''' </summary>
    Public Property modeForm() As Integer
        Set(ByVal value As Integer)
            modeForm_ = CStr(value)
        End Set
        Get
            Return CInt(modeForm_)
        End Get

    End Property


End Class
