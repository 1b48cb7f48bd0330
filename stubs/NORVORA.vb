' Stand-in for the host program's application object and its maker's control, graphics, error,
' dialogue, log and utility libraries, which can't be had here: only the members that the plug-in calls.
Imports System.Runtime.CompilerServices

Namespace NORVORA
    ''' <summary>A picture control that acts as a button.</summary>
    Public Class myPictureButton
        Inherits PictureBox
        Public Property ShadowSize As Size
        Public Property OnlyNonTransparentAreasAreClickable As Boolean = True
    End Class

    Public Module modApp
        ''' <summary>The host's application object: Nothing until the host sets it.</summary>
        Public oApp As clsApp
    End Module

    Public Class clsApp
        Public Property AppName As String = "Host"
        Public Property UserInfo As New clsUserInfo
        Public Property AppDesktop As New clsAppDesktop
    End Class

    Public Class clsUserInfo
        Public Property IsDealer As Boolean
    End Class

    ''' <summary>The host's main window, which shows the screens that plug-ins open.</summary>
    Public Class clsAppDesktop
        Public Sub DisplayForm(oForm As Form)
            oForm.Show()
        End Sub
    End Class
End Namespace

Namespace NORVORA.J2Graphics
    Public Class BitmapFilter
        ''' <summary>A copy of the image with each pixel blended toward the colour by Amount (0 to 1), its alpha kept.</summary>
        Public Shared Function Tint(oImage As Image, oColour As Color, Amount As Double) As Bitmap
            Dim bmp As New Bitmap(oImage)
            For X = 0 To bmp.Width - 1
                For Y = 0 To bmp.Height - 1
                    Dim P As Color = bmp.GetPixel(X, Y)
                    bmp.SetPixel(X, Y, Color.FromArgb(P.A, CInt(P.R + (CInt(oColour.R) - P.R) * Amount), CInt(P.G + (CInt(oColour.G) - P.G) * Amount), CInt(P.B + (CInt(oColour.B) - P.B) * Amount)))
                Next
            Next
            Return bmp
        End Function
    End Class

    Public Module modGraphics
        ''' <summary>The host application's theme colour.</summary>
        Private ReadOnly AppThemeColour As Color = Color.SteelBlue

        <Extension> Public Function GetThumbnail(oImage As Image, oSize As Size) As Image
            Return New Bitmap(oImage, oSize)
        End Function

        <Extension> Public Function GetThumbnail(oImage As Image, Width As Integer, Height As Integer) As Image
            Return oImage.GetThumbnail(New Size(Width, Height))
        End Function

        ''' <summary>With KeepAspectRatio the image is scaled to fit inside the size.</summary>
        <Extension> Public Function GetThumbnail(oImage As Image, oSize As Size, KeepAspectRatio As Boolean) As Image
            If KeepAspectRatio Then
                Dim Scale As Double = Math.Min(oSize.Width / oImage.Width, oSize.Height / oImage.Height)
                oSize = New Size(CInt(oImage.Width * Scale), CInt(oImage.Height * Scale))
            End If
            Return oImage.GetThumbnail(oSize)
        End Function

        <Extension> Public Function TintImageToAppTheme(oImage As Image) As Image
            Return BitmapFilter.Tint(oImage, AppThemeColour, 0.3)
        End Function

        ''' <summary>The font, made smaller in half points until the text fits the size.</summary>
        Public Function GetFontToFit(Text As String, oSize As SizeF, oSF As StringFormat, oFont As Font) As Font
            Using bmp As New Bitmap(1, 1), G As Graphics = Graphics.FromImage(bmp)
                Do While oFont.Size > 1
                    Dim oMeasured As SizeF = G.MeasureString(Text, oFont, Integer.MaxValue, oSF)
                    If oMeasured.Width <= oSize.Width AndAlso oMeasured.Height <= oSize.Height Then Exit Do
                    oFont = New Font(oFont.FontFamily, oFont.Size - 0.5F, oFont.Style)
                Loop
            End Using
            Return oFont
        End Function
    End Module
End Namespace

Namespace NORVORA.J2Errors
    ''' <summary>An error whose message is meant for the user.</summary>
    Public Class myAppException
        Inherits Exception
    End Class
End Namespace

Namespace NORVORA.J2Dialogue
    Public Module modDialogues
        Public Sub ErrorMsg(Text As String)
            MessageBox.Show(Text, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub
    End Module
End Namespace

Namespace NORVORA.J2Logs
    Public Module modLog
        Public Sub LogError(ex As Exception)
            Console.Error.WriteLine(ex)
        End Sub
    End Module
End Namespace

Namespace NORVORA.Utility
    Public Module modUtility
        Public Function DebugMode() As Boolean
            Return Diagnostics.Debugger.IsAttached
        End Function

        <Extension> Public Function LastWriteTime(oAssembly As Reflection.Assembly) As Date
            Return IO.File.GetLastWriteTime(oAssembly.Location)
        End Function

        <Extension> Public Function AssemblyVersion(oAssembly As Reflection.Assembly) As Version
            Return oAssembly.GetName.Version
        End Function
    End Module
End Namespace

Namespace J2Resources
    ' Stand-in for the maker's shared image library: its art is a blank placeholder.
    Public Enum enumImages
        Error_Small_16x16
    End Enum

    Public Module ModuleLibrary
        Public Function GetResourceImage(enuImage As enumImages) As Image
            Return New Bitmap(16, 16)
        End Function
    End Module
End Namespace
