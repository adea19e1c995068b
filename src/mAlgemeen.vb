''' <summary>
''' The program's globals: its two databases, the running order totals and small helpers.
''' </summary>
Public Module mAlgemeen
    ' The temporary (Access) stock-take database with table Voorraad.
    Public dbTempDatabase As New cDatabase
    ' Brivator's Pervasive database with tables Artikel and ArtikelOmzet.
    Public dbBrivatorDatabase As New cDatabase

    ' Order totals that cVoorraad.CorrectProduct adds to.
    Public fKdTotBTWgeen, fKdTotBTWLaag, fKdBrBTWLaag, fKdTotBTWHoog, fKdBrBTWHoog, fKdBrFactTot As Double

    Public Sub WriteLogLine(ByVal sRegel As String)
        'Schrijf de regel met datum en tijd in Voorraad.log in de programmamap.
        System.IO.File.AppendAllText(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Voorraad.log"), Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & sRegel & vbCrLf)
    End Sub

    Public Sub Inc(ByRef lWaarde As Long, ByVal lStap As Long)
        lWaarde = lWaarde + lStap
    End Sub

    Public Sub Sleep(ByVal iMilliseconden As Integer)
        System.Threading.Thread.Sleep(iMilliseconden)
    End Sub

    Public Function ConvPervArtNr(ByVal oWaarde As Object) As String
        'Pervasive vult tekstvelden op met spaties en NUL-tekens.
        If IsDBNull(oWaarde) Then Return ""
        Return CStr(oWaarde).Trim(" "c, Chr(0))
    End Function
End Module
