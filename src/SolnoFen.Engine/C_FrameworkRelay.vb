''' <summary>
''' The relay response's Framework entry; no member of it is read yet.
''' </summary>
Friend Class C_FrameworkRelay
End Class
