Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Subclassed only to reach the protected shared GetIPictureDispFromPicture of AxHost.
''' </summary>
Friend Class C_PIC_IPictureDisp_AxHost
  Inherits AxHost

#Region " Allgemein "

  Public Sub New()
    MyBase.New(GUIDStdPicture)
  End Sub

#End Region

#Region " Funktionen "

  ''' <summary>
  ''' Returns an OLE IPictureDisp for toolbar icons.
  ''' </summary>
  Friend Function GetIPicture(ByVal img As Image) As Object
    Return GetIPictureDispFromPicture(img)
  End Function

#End Region

End Class
