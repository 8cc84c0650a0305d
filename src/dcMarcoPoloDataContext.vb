''' <summary>
''' The back office's data, on linq2db and PostgreSQL: one property per table that the export reads.
''' </summary>
Public Class dcMarcoPoloDataContext
    Inherits DataContext

    ''' <summary>
    ''' Every generator opens one context from gCxString inside a Using block, so a connection lives
    ''' only for that step. cx must be a PostgreSQL connection string.
    ''' </summary>
    Public Sub New(cx As String)
        MyBase.New(New DataOptions().UsePostgreSQL(cx))
    End Sub

    ''' <summary>
    ''' The table properties are set once, when a context is built. A query over them runs in the
    ''' database only when it is enumerated, as with ToList in the generators.
    ''' </summary>
    Public ReadOnly Property CarteFidel As ITable(Of CarteFidel) = GetTable(Of CarteFidel)()
    Public ReadOnly Property FournMags As ITable(Of FournMag) = GetTable(Of FournMag)()
    Public ReadOnly Property Model As ITable(Of Model) = GetTable(Of Model)()
    Public ReadOnly Property StatAchats As ITable(Of StatAchat) = GetTable(Of StatAchat)()
    Public ReadOnly Property Article As ITable(Of Article) = GetTable(Of Article)()
    Public ReadOnly Property Ventes As ITable(Of Vente) = GetTable(Of Vente)()
    Public ReadOnly Property VenteLignes As ITable(Of VenteLigne) = GetTable(Of VenteLigne)()
    Public ReadOnly Property VentePaiements As ITable(Of VentePaiement) = GetTable(Of VentePaiement)()

End Class

''' <summary>
''' With no name given, &lt;Table&gt; maps each class to the table of the same name, and each
''' &lt;Column&gt; property to the column of the same name.
''' </summary>
<Table> Public Class CarteFidel
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property intitule As Short
    <Column> Public Property prenom As String
    <Column> Public Property nom As String
    <Column> Public Property email As String
    <Column> Public Property tel As String
    <Column> Public Property mobile As String
    <Column> Public Property isOptOut As Boolean
    ''' <summary>
    ''' NotNull marks adr as non-nullable in the mapping. The tests always give it a value, an empty
    ''' string when the card has no address.
    ''' </summary>
    <Column, NotNull> Public Property adr As String
    <Column> Public Property adr2 As String
    <Column> Public Property cp As String
    <Column> Public Property ville As String
    ''' <summary>
    ''' These nullable columns read back as Nothing when unset. In the tests, a card with moisNaiss
    ''' but no anneeNaiss, or the reverse, gets an empty birth date in CONTACT.
    ''' </summary>
    <Column> Public Property moisNaiss As Integer?
    <Column> Public Property anneeNaiss As Integer?
    <Column> Public Property dateCreation As Date
    <Column> Public Property dateModif As Date
    <Column> Public Property idMag As Integer
End Class

<Table> Public Class FournMag
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property type As Integer
    <Column> Public Property raison_sociale As String
End Class

<Table> Public Class Categorie
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property nom As String
End Class

<Table> Public Class SousCategorie
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property idCat As Integer
    <Column> Public Property nom As String
    ''' <summary>
    ''' CanBeNull:=False tells linq2db that the related row always exists, which lets it use an
    ''' inner join. A row whose key matches nothing then drops out of any query that goes through
    ''' the association.
    ''' </summary>
    <Association(ThisKey:="idCat", OtherKey:="id", CanBeNull:=False)> Public Property Categorie As Categorie
End Class

<Table> Public Class Model
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property nom As String
    <Column> Public Property visible As Boolean
    <Column> Public Property idSCat As Integer
    <Column> Public Property idFourn As Integer
    <Association(ThisKey:="idSCat", OtherKey:="id", CanBeNull:=False)> Public Property SousCategorie As SousCategorie
    <Association(ThisKey:="idFourn", OtherKey:="id", CanBeNull:=False)> Public Property FournMag As FournMag
End Class

<Table> Public Class Couleur
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property nom As String
End Class

<Table> Public Class Taille
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property nom As String
End Class

<Table> Public Class Article
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property idMod As Integer
    <Column> Public Property idCouleur As Integer
    <Column> Public Property idTaille As Integer
    ''' <summary>
    ''' A nullable Boolean. An article whose visibility is unset is written as N in REF_ARTICLE,
    ''' just like one set to False.
    ''' </summary>
    <Column, Nullable> Public Property visible As Boolean?
    <Column> Public Property codeB_EAN As String
    <Association(ThisKey:="idCouleur", OtherKey:="id", CanBeNull:=False)> Public Property Couleur As Couleur
    <Association(ThisKey:="idTaille", OtherKey:="id", CanBeNull:=False)> Public Property Taille As Taille
End Class

''' <summary>
''' StatAchat has no primary key; each purchase is one row. The tests expect the earliest date per
''' model in REF_PRODUIT and per article in REF_ARTICLE.
''' </summary>
<Table> Public Class StatAchat
    <Column> Public Property idMod As Integer
    <Column> Public Property idArt As Integer
    <Column> Public Property [date] As Date
End Class

''' <summary>A sales receipt; idCarte is empty for a sale without a loyalty card.</summary>
<Table> Public Class Vente
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property idCarte As Integer?
    <Column> Public Property idMag As Integer
    ''' <summary>
    ''' The date carries a time of day, and the window compares it with a midnight. A receipt at
    ''' 23:59 on the day before the window is therefore left out.
    ''' </summary>
    <Column> Public Property [date] As Date
    <Column> Public Property montant As Decimal
End Class

<Table> Public Class VenteLigne
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property idVente As Integer
    <Column> Public Property idArt As Integer
    <Column> Public Property qte As Integer
    <Column> Public Property montant As Decimal
    ''' <summary>
    ''' The window filters in LigneTicket and MoyenPaiement reach the receipt's date through this
    ''' association.
    ''' </summary>
    <Association(ThisKey:="idVente", OtherKey:="id", CanBeNull:=False)> Public Property Vente As Vente
    <Association(ThisKey:="idArt", OtherKey:="id", CanBeNull:=False)> Public Property Article As Article
End Class

<Table> Public Class VentePaiement
    <PrimaryKey> Public Property id As Integer
    <Column> Public Property idVente As Integer
    <Column> Public Property mode As String
    <Column> Public Property montant As Decimal
    <Association(ThisKey:="idVente", OtherKey:="id", CanBeNull:=False)> Public Property Vente As Vente
End Class
