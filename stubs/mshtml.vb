' Stand-in for mshtml, the browser DOM that App Studio hands to
' WADPreviewImageGeneration.MakeLayoutImage: the interfaces with the members the library calls,
' and a plain img and div element that keep their attributes and style for the host's part.

Namespace Global.mshtml

    Public Interface IHTMLElement
        ReadOnly Property style() As IHTMLStyle
        ReadOnly Property tagName() As String
        ReadOnly Property parentElement() As IHTMLElement
        ''' <summary>DBNull.Value when the attribute is absent.</summary>
        Function getAttribute(ByVal strAttributeName As String, Optional ByVal lFlags As Integer = 0) As Object
        Sub setAttribute(ByVal strAttributeName As String, ByVal AttributeValue As Object, Optional ByVal lFlags As Integer = 1)
    End Interface

    Public Interface IHTMLElement2
        ReadOnly Property currentStyle() As IHTMLCurrentStyle
        ReadOnly Property clientWidth() As Integer
        ReadOnly Property clientHeight() As Integer
    End Interface

    Public Interface IHTMLImgElement
        Property width() As Integer
        Property height() As Integer
    End Interface

    Public Interface IHTMLDivElement
    End Interface

    Public Interface IHTMLStyle
        Property width() As Object
        Property height() As Object
        Property backgroundImage() As String
    End Interface

    Public Interface IHTMLCurrentStyle
        ReadOnly Property width() As Object
    End Interface

    ''' <summary>
    ''' Inline style; as the host lays nothing out, it is also the computed style.
    ''' </summary>
    Public Class HTMLStyle
        Implements IHTMLStyle, IHTMLCurrentStyle

        Private mWidth, mHeight As Object
        Private mBackgroundImage As String = ""

        Public Property width() As Object Implements IHTMLStyle.width
            Get
                Return mWidth
            End Get
            Set(ByVal value As Object)
                mWidth = value
            End Set
        End Property

        Private ReadOnly Property currentWidth() As Object Implements IHTMLCurrentStyle.width
            Get
                Return mWidth
            End Get
        End Property

        Public Property height() As Object Implements IHTMLStyle.height
            Get
                Return mHeight
            End Get
            Set(ByVal value As Object)
                mHeight = value
            End Set
        End Property

        Public Property backgroundImage() As String Implements IHTMLStyle.backgroundImage
            Get
                Return mBackgroundImage
            End Get
            Set(ByVal value As String)
                mBackgroundImage = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' An element with case-insensitive attributes, as in HTML; the host sets its parent and
    ''' client size.
    ''' </summary>
    Public MustInherit Class HTMLElement
        Implements IHTMLElement, IHTMLElement2

        Private mTagName As String
        Private mStyle As New HTMLStyle
        Private mAttributes As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Parent As IHTMLElement
        Public ClientSize As System.Drawing.Size

        Protected Sub New(ByVal iTagName As String)
            mTagName = iTagName
        End Sub

        Public ReadOnly Property style() As IHTMLStyle Implements IHTMLElement.style
            Get
                Return mStyle
            End Get
        End Property

        Public ReadOnly Property tagName() As String Implements IHTMLElement.tagName
            Get
                Return mTagName
            End Get
        End Property

        Public ReadOnly Property parentElement() As IHTMLElement Implements IHTMLElement.parentElement
            Get
                Return Parent
            End Get
        End Property

        Public Function getAttribute(ByVal strAttributeName As String, Optional ByVal lFlags As Integer = 0) As Object Implements IHTMLElement.getAttribute
            If mAttributes.ContainsKey(strAttributeName) Then
                Return mAttributes(strAttributeName)
            End If
            Return DBNull.Value
        End Function

        ''' <summary>
        ''' lFlags is ignored and names always match regardless of case, whereas in mshtml a flag of
        ''' 1, the default here, makes setAttribute respect the name's case.
        ''' </summary>
        Public Sub setAttribute(ByVal strAttributeName As String, ByVal AttributeValue As Object, Optional ByVal lFlags As Integer = 1) Implements IHTMLElement.setAttribute
            mAttributes(strAttributeName) = AttributeValue
        End Sub

        Public ReadOnly Property currentStyle() As IHTMLCurrentStyle Implements IHTMLElement2.currentStyle
            Get
                Return mStyle
            End Get
        End Property

        Public ReadOnly Property clientWidth() As Integer Implements IHTMLElement2.clientWidth
            Get
                ' The size is 0 by 0 until the host sets ClientSize, whereas mshtml measures the
                ' laid-out element.
                Return ClientSize.Width
            End Get
        End Property

        Public ReadOnly Property clientHeight() As Integer Implements IHTMLElement2.clientHeight
            Get
                Return ClientSize.Height
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The width and height properties reflect the attributes of the same name, as in a browser.
    ''' </summary>
    Public Class HTMLImgElement
        Inherits HTMLElement
        Implements IHTMLImgElement

        Public Sub New()
            MyBase.New("IMG")
        End Sub

        Public Property width() As Integer Implements IHTMLImgElement.width
            Get
                Return ReflectedSize("width")
            End Get
            Set(ByVal value As Integer)
                setAttribute("width", value.ToString())
            End Set
        End Property

        Public Property height() As Integer Implements IHTMLImgElement.height
            Get
                Return ReflectedSize("height")
            End Get
            Set(ByVal value As Integer)
                setAttribute("height", value.ToString())
            End Set
        End Property

        Private Function ReflectedSize(ByVal iName As String) As Integer
            Dim lValue As Integer
            Integer.TryParse(Convert.ToString(getAttribute(iName)), lValue)
            Return lValue
        End Function
    End Class

    Public Class HTMLDivElement
        Inherits HTMLElement
        Implements IHTMLDivElement

        Public Sub New()
            MyBase.New("DIV")
        End Sub
    End Class

End Namespace
