Option Explicit On

Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Subclassed only to reach the protected shared GetIPictureDispFromPicture of AxHost.
''' </summary>
Friend Class C_PIC_IPictureDisp_AxHost
  Inherits AxHost

  ''' <summary>CLSID of OLE's standard picture object.</summary>
  Private Const GUIDStdPicture As String = "{0BE35204-8F91-11CE-9DE3-00AA004BB851}"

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
