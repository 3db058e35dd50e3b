Option Strict On
Option Explicit On



''' <summary>
''' This namespace must match the service's types namespace, or these values will not
''' deserialise.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.18408"),  _
 System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:ec.europa.eu:taxud:vies:services:checkVat:types")>  _
Public Enum matchCode
    
    ''' <summary>
    ''' The service sends and expects the text "1" here; the member is named Item1 because an
    ''' identifier cannot begin with a digit.
    ''' </summary>
    <System.Xml.Serialization.XmlEnumAttribute("1")>  _
    Item1
    
    ''' <summary>
    ''' Maps to the text "2" in the XML; XmlSerializer rejects any text that matches neither
    ''' attribute value rather than falling back to a default member.
    ''' </summary>
    <System.Xml.Serialization.XmlEnumAttribute("2")>  _
    Item2
End Enum

''' <summary>
''' Handler shape for the checkVat completion event; handlers read the outcome through the
''' properties of e, which throw if the call failed or was cancelled.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
Public Delegate Sub checkVatCompletedEventHandler(ByVal sender As Object, ByVal e As checkVatCompletedEventArgs)

''' <summary>
''' Same pattern for the approximate check, whose event arguments carry a longer result set with
''' trader details and match codes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408")>  _
Public Delegate Sub checkVatApproxCompletedEventHandler(ByVal sender As Object, ByVal e As checkVatApproxCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class checkVatCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Positional outputs of one finished checkVat call; each property below reads a fixed index,
    ''' so this array's order must match the order in which the results were packed.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Keeps the array reference as passed, so later changes to that array show through the
    ''' properties; exception and cancelled go to the base class, which exposes them as Error and
    ''' Cancelled.
    ''' </summary>
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property countryCode() As String
        Get
            ' Runs before every read and throws if the call was cancelled or ended with an error,
            ' so a failed call never returns a result value through these properties.
            Me.RaiseExceptionIfNecessary
            ' Reads index 0; an array shorter than six entries raises IndexOutOfRangeException
            ' here or in a later property.
            Return CType(Me.results(0),String)
        End Get
    End Property
    
    Public ReadOnly Property vatNumber() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(1),String)
        End Get
    End Property
    
    Public ReadOnly Property requestDate() As Date
        Get
            Me.RaiseExceptionIfNecessary
            ' The conversion from Object goes through the runtime's Date conversion, so the stored
            ' value must be a Date or something that converts to one.
            Return CType(Me.results(2),Date)
        End Get
    End Property
    
    Public ReadOnly Property valid() As Boolean
        Get
            Me.RaiseExceptionIfNecessary
            ' Index 3 holds the service's own verdict; it is only reachable once the error and
            ' cancellation checks above have passed.
            Return CType(Me.results(3),Boolean)
        End Get
    End Property
    
    Public ReadOnly Property name() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(4),String)
        End Get
    End Property
    
    Public ReadOnly Property address() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Index 5 is the highest this class reads, so results needs at least six entries.
            Return CType(Me.results(5),String)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class checkVatApproxCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Sixteen positional outputs, indices 0 to 15; indices 0 to 3 mean the same as in
    ''' checkVatCompletedEventArgs, but the layout differs from index 4 onward.
    ''' </summary>
    Private results() As Object
    
    Public Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        ' Stores the reference without copying, as in checkVatCompletedEventArgs.
        Me.results = results
    End Sub
    
    Public ReadOnly Property countryCode() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
    
    Public ReadOnly Property vatNumber() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(1),String)
        End Get
    End Property
    
    Public ReadOnly Property requestDate() As Date
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(2),Date)
        End Get
    End Property
    
    Public ReadOnly Property valid() As Boolean
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(3),Boolean)
        End Get
    End Property
    
    Public ReadOnly Property traderName() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' From index 4 this class holds trader fields where checkVatCompletedEventArgs holds
            ' name and address, so the two argument types cannot share one index map.
            Return CType(Me.results(4),String)
        End Get
    End Property
    
    Public ReadOnly Property traderCompanyType() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(5),String)
        End Get
    End Property
    
    Public ReadOnly Property traderAddress() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(6),String)
        End Get
    End Property
    
    Public ReadOnly Property traderStreet() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(7),String)
        End Get
    End Property
    
    Public ReadOnly Property traderPostcode() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(8),String)
        End Get
    End Property
    
    Public ReadOnly Property traderCity() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(9),String)
        End Get
    End Property
    
    Public ReadOnly Property traderNameMatch() As matchCode
        Get
            Me.RaiseExceptionIfNecessary
            ' Indices 10 to 14 pair with the trader fields at 4, 5, 7, 8 and 9 in that order
            ' (name, company type, street, postcode, city); the address at index 6 has no match
            ' code.
            Return CType(Me.results(10),matchCode)
        End Get
    End Property
    
    Public ReadOnly Property traderCompanyTypeMatch() As matchCode
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(11),matchCode)
        End Get
    End Property
    
    Public ReadOnly Property traderStreetMatch() As matchCode
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(12),matchCode)
        End Get
    End Property
    
    Public ReadOnly Property traderPostcodeMatch() As matchCode
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(13),matchCode)
        End Get
    End Property
    
    Public ReadOnly Property traderCityMatch() As matchCode
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(14),matchCode)
        End Get
    End Property
    
    Public ReadOnly Property requestIdentifier() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Index 15 is the last, so results needs sixteen entries for every property here to
            ' work.
            Return CType(Me.results(15),String)
        End Get
    End Property
End Class
