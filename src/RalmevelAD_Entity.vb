Imports System.Drawing

''' <summary>
''' Holds one ad: ImgUrl and ImgLinkUrl come from the XML item row, ImgName locates the image file
''' in the ad folder, and OneImage is set only after that file decodes.
''' </summary>
Public Class RalmevelAD_Entity

    ''' <summary>
    ''' The string fields start as empty strings, so an ad whose row lacked a value still returns a
    ''' string.
    ''' </summary>
    Private m_ImgUrl As String = ""
    Private m_ImgName As String = ""
    Private m_Image As Image = Nothing
    Private m_ImgLinkUrl As String = ""

    Public Property ImgUrl() As String
        Get
            Return m_ImgUrl
        End Get
        Set(Value As String)
            m_ImgUrl = Value
        End Set
    End Property

    Public Property ImgName() As String
        Get
            Return m_ImgName
        End Get
        Set(Value As String)
            m_ImgName = Value
        End Set
    End Property

    Public Property OneImage() As Image
        Get
            Return m_Image
        End Get
        Set(Value As Image)
            m_Image = Value
        End Set
    End Property

    Public Property ImgLinkUrl() As String
        Get
            Return m_ImgLinkUrl
        End Get
        Set(Value As String)
            m_ImgLinkUrl = Value
        End Set
    End Property

End Class
