Public Class ElementTaggerNameDialog


    ''' <summary>
    ''' These three fields are written only by the button handlers, and the Selected properties read
    ''' them. Cancelled starts as False.
    ''' </summary>
    Private PresetName As String
    Private TagDescription As String
    Private Cancelled As Boolean

    Public Property SelectedPresetName As String
        Get
            Return PresetName
        End Get
        Set(value As String)

        End Set
    End Property
    Public Property SelectedTagDescription As String
        Get
            Return TagDescription
        End Get
        Set(value As String)

        End Set
    End Property
    Public Property SelectedCancel As Boolean
        Get
            Return Cancelled
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Both texts are stored before they are checked. After a rejected click the properties
    ''' therefore still return the incomplete input, and the dialog stays open until both texts are
    ''' non-empty.
    ''' </summary>
    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        PresetName = ComboBoxPreset.Text
        TagDescription = TextBoxTagDescription.Text
        If PresetName = "" Or TagDescription = "" Then
            MsgBox("Please enter a valid name.", MsgBoxStyle.OkOnly, "Missing Name")
        Else
            Cancelled = False
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Sets Cancelled to True before closing, so the caller can tell this outcome apart from a
    ''' valid OK.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Cancelled = True
        Me.Close()
    End Sub

End Class
