''' <summary>
''' Holds one receipt item: its position, code, name, quantity, price, tax group, discount and
''' total. Smetka.ReadFile sets Broj, Naziv, Kol, DDV and Cena; nothing shown sets Sifra, Discount
''' or Vkupno. Smetka.PrintLine reads the item and may shorten Naziv to 18 characters in place. Kol,
''' Cena, Discount and Vkupno are Single, so they hold only about seven significant digits, and
''' amounts derived from them carry binary rounding.
''' </summary>
Public Class Stavka
    Private _Broj As Integer
    Private _Sifra As String
    Private _Naziv As String
    Private _Kol As Single
    Private _Cena As Single
    Private _DDV As String
    Private _Discount As Single
    Private _Vkupno As Single

    Public Property Broj() As Integer
        Get
            Return _Broj
        End Get
        Set(ByVal value As Integer)
            _Broj = value
        End Set
    End Property

    Public Property Sifra() As String
        Get
            Return _Sifra
        End Get
        Set(ByVal value As String)
            _Sifra = value
        End Set
    End Property

    Public Property Naziv() As String
        Get
            Return _Naziv
        End Get
        Set(ByVal value As String)
            _Naziv = value
        End Set
    End Property

    Public Property Kol() As Single
        Get
            Return _Kol
        End Get
        Set(ByVal value As Single)
            _Kol = value
        End Set
    End Property

    Public Property Cena() As Single
        Get
            Return _Cena
        End Get
        Set(ByVal value As Single)
            _Cena = value
        End Set
    End Property

    Public Property DDV() As String
        Get
            Return _DDV
        End Get
        Set(ByVal value As String)
            _DDV = value
        End Set
    End Property

    Public Property Discount() As Single
        Get
            Return _Discount
        End Get
        Set(ByVal value As Single)
            _Discount = value
        End Set
    End Property

    Public Property Vkupno() As Single
        Get
            Return _Vkupno
        End Get
        Set(ByVal value As Single)
            _Vkupno = value
        End Set
    End Property

End Class
