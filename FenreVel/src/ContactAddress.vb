''' <summary>A postal address of a contact: the vCard ADR parts, with Value holding the address as one line when the card gives no parts.</summary>
Public Class ContactAddress
    Inherits ContactField

    Public Property PoBox As String = ""
    Public Property Extended As String = ""
    Public Property Street As String = ""
    Public Property Locality As String = ""
    Public Property Region As String = ""
    Public Property PostalCode As String = ""
    Public Property Country As String = ""

    ''' <summary>The address on one line: "1 Main St, Suite 2, Springfield, IL 62701, USA", or Value when it has no parts.</summary>
    Public ReadOnly Property OneLine As String
        Get
            Dim Town As String = String.Join(" ", {Region.Trim(), PostalCode.Trim()}.Where(Function(P) P <> ""))
            Dim Parts As String() = {PoBox.Trim(), Street.Trim(), Extended.Trim(), Locality.Trim(), Town, Country.Trim()}
            Dim Line As String = String.Join(", ", Parts.Where(Function(P) P <> ""))
            Return If(Line <> "", Line, Value.Trim())
        End Get
    End Property

    ''' <summary>The address on lines as a letter has it: street, further lines, "City, Region Postcode", country; Value when it has no parts.</summary>
    Public ReadOnly Property Lines As String
        Get
            Dim Town As String = String.Join(" ", {Region.Trim(), PostalCode.Trim()}.Where(Function(P) P <> ""))
            Dim City As String = Locality.Trim() & If(Town <> "", ", " & Town, "")
            Dim Parts As String() = {Street.Trim(), Extended.Trim(), PoBox.Trim(), City, Country.Trim()}
            Dim Written As String = String.Join(vbCrLf, Parts.Where(Function(P) P <> ""))
            Return If(Written <> "", Written, Value.Trim())
        End Get
    End Property
End Class
