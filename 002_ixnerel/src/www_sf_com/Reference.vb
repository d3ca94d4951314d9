' Declares XML-serializable data classes for a film result document in the filmresult XML
' namespace, for use with XmlSerializer. FilmResult is the root shape: a title string, a Long
' count, arrays of ImmpResult, OriginalResult and HuvrollerResult, and one BildResult. Each class
' keeps its data in a private field behind a plain property, and the serializer reads and fills
' values through those properties. Option Strict Off permits late binding and implicit narrowing
' here, while Option Explicit On still requires declared variables.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace www_sf_com
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "1")>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.ComponentModel.DesignerCategoryAttribute("code")>  _
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.sf.com/filmresult")>  _
    Partial Public Class FilmResult
        
        ''' <summary>
        ''' Property names become element names as they stand, so renaming a property changes the
        ''' XML it reads and writes.
        ''' </summary>
        Private titelField As String
        
        ''' <summary>
        ''' A Long value type, so it is 0 when the element is absent rather than Nothing.
        ''' </summary>
        Private immpAmountField As Long
        
        ''' <summary>
        ''' The array fields and bilderField stay Nothing until the serializer or a caller sets
        ''' them.
        ''' </summary>
        Private immpField() As ImmpResult
        
        Private originalField() As OriginalResult
        
        Private huvrollerField() As HuvrollerResult
        
        Private bilderField As BildResult
        
        '''<remarks/>
        Public Property titel() As String
            Get
                Return Me.titelField
            End Get
            Set
                ' Setters store the value as given, with no trimming, checks or change notice, so
                ' any string, including Nothing, is accepted.
                Me.titelField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property immpAmount() As Long
            Get
                Return Me.immpAmountField
            End Get
            Set
                Me.immpAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("result", IsNullable:=false)>  _
        Public Property immp() As ImmpResult()
            Get
                ' Because of XmlArrayItem, the array maps to a wrapper element named immp holding
                ' one element named result per entry. IsNullable False means Nothing entries are
                ' left out rather than written as nil elements.
                Return Me.immpField
            End Get
            Set
                Me.immpField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("result", IsNullable:=false)>  _
        Public Property original() As OriginalResult()
            Get
                ' Uses the same wrapper and result item layout as immp.
                Return Me.originalField
            End Get
            Set
                Me.originalField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayItemAttribute("result", IsNullable:=false)>  _
        Public Property huvroller() As HuvrollerResult()
            Get
                ' Also uses the wrapper and result item layout.
                Return Me.huvrollerField
            End Get
            Set
                Me.huvrollerField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property bilder() As BildResult
            Get
                ' A single BildResult, serialized as one child element rather than a list.
                Return Me.bilderField
            End Get
            Set
                Me.bilderField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "1")>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.sf.com/filmresult")>  _
    Partial Public Class ImmpResult
        
        ''' <summary>
        ''' The only data of each immp entry is this url string.
        ''' </summary>
        Private urlField As String
        
        '''<remarks/>
        Public Property url() As String
            Get
                Return Me.urlField
            End Get
            Set
                Me.urlField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "1")>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.sf.com/filmresult")>  _
    Partial Public Class OriginalResult
        
        ''' <summary>
        ''' This titel belongs to each OriginalResult entry and is separate from the FilmResult
        ''' titel.
        ''' </summary>
        Private titelField As String
        
        ''' <summary>
        ''' Keeps its spelling, since the element name is taken from the property name.
        ''' </summary>
        Private constructtNameField As String
        
        Private urlField As String
        
        Private itemTypeField As String
        
        '''<remarks/>
        Public Property titel() As String
            Get
                Return Me.titelField
            End Get
            Set
                Me.titelField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property constructtName() As String
            Get
                Return Me.constructtNameField
            End Get
            Set
                Me.constructtNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property url() As String
            Get
                Return Me.urlField
            End Get
            Set
                Me.urlField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property itemType() As String
            Get
                Return Me.itemTypeField
            End Get
            Set
                Me.itemTypeField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "1")>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.sf.com/filmresult")>  _
    Partial Public Class HuvrollerResult
        
        ''' <summary>
        ''' The element is named variant, after the property below.
        ''' </summary>
        Private variantField As String
        
        Private descField As String
        
        Private iconurlField As String
        
        Private namnField As String
        
        Private anstallningsnrField As String
        
        Private tabellurlField As String
        
        '''<remarks/>
        Public Property [variant]() As String
            Get
                ' Brackets let the property use Variant, a reserved word in VB, as its name.
                Return Me.variantField
            End Get
            Set
                Me.variantField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property desc() As String
            Get
                Return Me.descField
            End Get
            Set
                Me.descField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property iconurl() As String
            Get
                Return Me.iconurlField
            End Get
            Set
                Me.iconurlField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property namn() As String
            Get
                Return Me.namnField
            End Get
            Set
                Me.namnField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property anstallningsnr() As String
            Get
                Return Me.anstallningsnrField
            End Get
            Set
                Me.anstallningsnrField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property tabellurl() As String
            Get
                Return Me.tabellurlField
            End Get
            Set
                Me.tabellurlField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "1")>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.sf.com/filmresult")>  _
    Partial Public Class BildResult
        
        ''' <summary>
        ''' Two strings for one image, reached through the bilder property of FilmResult.
        ''' </summary>
        Private rubrikField As String
        
        Private bildurlField As String
        
        '''<remarks/>
        Public Property rubrik() As String
            Get
                Return Me.rubrikField
            End Get
            Set
                Me.rubrikField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property bildurl() As String
            Get
                Return Me.bildurlField
            End Get
            Set
                Me.bildurlField = value
            End Set
        End Property
    End Class
    
End Namespace
