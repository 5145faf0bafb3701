Namespace App
    Partial Friend Class SampleDialog
        Inherits System.Windows.Forms.Form

        ' == List of Controls ==

        Friend WithEvents ImgDomainList As System.Windows.Forms.PictureBox
        Public WithEvents lblText As System.Windows.Forms.Label
        Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
        Private components As System.ComponentModel.IContainer
        Public WithEvents imgIPAddressList As System.Windows.Forms.PictureBox
        Public WithEvents imgComputerList As System.Windows.Forms.PictureBox

    End Class
End Namespace
