Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms

''' <summary>
''' Reconciles a physical stock count with stock figures from the Brivator database, using the
''' Voorraad table in the temporary database as the meeting point. LeesDataFile reads scan files
''' into ScanAantal through HoogScanOp, and LeesPervasiveArtikelen and GetExtraDescriptions copy
''' stock figures and names into the same rows. VerwijderGelijken then deletes the rows where both
''' counts agree, so it only leaves differences once both sides are filled. The class holds no
''' fields; every method works through the shared dbTempDatabase and dbBrivatorDatabase objects and
''' closes their connection or recordset before returning. The Gevonden column links the steps: new
''' scan rows start at 0, the Brivator import sets 1, and GetExtraDescriptions fills in the rows
''' still at 0. CorrectProduct books one difference as an order line and adds its amount to shared
''' VAT totals.
''' </summary>
Public Class cVoorraad
	
	' Verdubbel enkele aanhalingstekens zodat een waarde veilig in een SQL-tekst staat.
	Private Function SqlTekst(ByVal sWaarde As String) As String
		' A value like 12'A becomes 12''A, which SQL reads back as a single quote; each text value
		' placed between quotes in the queries below passes through here.
		SqlTekst = Replace(sWaarde, "'", "''")
	End Function
	
	' Doe een scan op een artikelnr en hoog de hoevelheid met ScanCount op. Als het artikel niet bestaat voeg dit toe.
	Public Function HoogScanOp(ByVal strArtNr As String, ByVal ScanCount As Integer) As Boolean
		' Holds the outcome of the last query run, so True means the row now holds the new count;
		' the connection is closed on every path before returning.
		Dim tmpSucces As Boolean
		
		' Field 1 of this select is ScanAantal, which the update below reads.
		tmpSucces = dbTempDatabase.ExecuteQuery("select Artikelnr, ScanAantal from Voorraad where Artikelnr = '" & SqlTekst(strArtNr) & "'")
		If tmpSucces = True Then
			If dbTempDatabase.rsRecordset.EOF = False Then
				' Adds to the stored count: a row with ScanAantal 3 scanned with ScanCount 2 ends
				' at 5. Str puts a leading space before positive numbers, which SQL ignores, and a
				' negative ScanCount lowers the count.
				tmpSucces = dbTempDatabase.ExecuteQuery("update Voorraad set ScanAantal = " & Str(Val(dbTempDatabase.rsRecordset.Fields.Item(1).Value) + ScanCount) & " where Artikelnr = '" & SqlTekst(strArtNr) & "'")
			Else
				' New scans start with Gevonden 0, meaning not yet matched to a Brivator article;
				' LeesPervasiveArtikelen and GetExtraDescriptions act on this flag.
				tmpSucces = dbTempDatabase.ExecuteQuery("insert into Voorraad (Artikelnr, ScanAantal, Gevonden) values ('" & SqlTekst(strArtNr) & "'," & Str(ScanCount) & ", 0)")
			End If
			dbTempDatabase.CloseConnection()
		Else
			' When the lookup query itself fails, the article is treated as new and inserted with
			' the scanned count.
			tmpSucces = dbTempDatabase.ExecuteQuery("insert into Voorraad (Artikelnr, ScanAantal, Gevonden) values ('" & SqlTekst(strArtNr) & "'," & Str(ScanCount) & ", 0)")
			dbTempDatabase.CloseConnection()
		End If
		HoogScanOp = tmpSucces
	End Function
	
	' Haal van een artikel de naam en voorraad op uit Pervasive Excel en sla ook deze regel van de dataabase op.
	Public Function ArtikelVanPervasive(ByVal strArtNr As String, ByVal strArtNaam1 As String, ByVal strArtNaam2 As String, ByVal intVoorraad As Integer, ByVal intGeresVoorraad As Integer, ByVal intBeginVoorraad As Integer, ByVal intTechnVoorraad As Integer, ByVal intConsigVoorraad As Integer, Optional ByVal OnlyAddKnownArt As Boolean = False) As Boolean
		' Stays False when nothing is written, for example for an unknown article with zero stock,
		' so False does not always mean a database error.
		Dim tmpSucces As Boolean
		
		' An empty article number writes nothing and returns False.
		If strArtNr <> "" Then
			If dbTempDatabase.ExecuteQuery("select Artikelnr, ScanAantal from Voorraad where Artikelnr = '" & SqlTekst(strArtNr) & "'") Then
				If dbTempDatabase.rsRecordset.EOF = False Then
					' A known row gets fresh stock figures and names, while ScanAantal and
					' Gevonden are left as they are, so earlier scans survive the import.
					tmpSucces = dbTempDatabase.ExecuteQuery("update Voorraad set Voorraad=" & Str(intVoorraad) & ",Naam1='" & SqlTekst(strArtNaam1) & "',Naam2='" & SqlTekst(strArtNaam2) & "', TechnVoorraad=" & Str(intTechnVoorraad) & ", ConsigVoorraad=" & Str(intConsigVoorraad) & ", BeginVoorraad=" & Str(intBeginVoorraad) & ", GeresVoorraad=" & Str(intGeresVoorraad) & " where Artikelnr ='" & SqlTekst(strArtNr) & "'")
				Else
					' Unknown articles are added only when they have stock and the caller allows
					' new articles; with OnlyAddKnownArt True this function only updates existing
					' rows.
					If (intVoorraad <> 0) And (OnlyAddKnownArt = False) Then
						tmpSucces = dbTempDatabase.ExecuteQuery("insert into Voorraad (Artikelnr, ScanAantal, Voorraad, TechnVoorraad, ConsigVoorraad, BeginVoorraad, GeresVoorraad, Naam1, Naam2) values('" & SqlTekst(strArtNr) & "', 0, " & Str(intVoorraad) & "," & Str(intTechnVoorraad) & "," & Str(intConsigVoorraad) & "," & Str(intBeginVoorraad) & "," & Str(intGeresVoorraad) & ",'" & SqlTekst(strArtNaam1) & "','" & SqlTekst(strArtNaam2) & "')")
						' A failed insert falls back to updating the row with the same values.
						If tmpSucces = False Then
							tmpSucces = dbTempDatabase.ExecuteQuery("update Voorraad set Voorraad=" & Str(intVoorraad) & ",Naam1='" & SqlTekst(strArtNaam1) & "',Naam2='" & SqlTekst(strArtNaam2) & "', TechnVoorraad=" & Str(intTechnVoorraad) & ", ConsigVoorraad=" & Str(intConsigVoorraad) & ", BeginVoorraad=" & Str(intBeginVoorraad) & ", GeresVoorraad=" & Str(intGeresVoorraad) & " where Artikelnr ='" & SqlTekst(strArtNr) & "'")
						End If
					End If
				End If
				dbTempDatabase.CloseConnection()
			Else
				' Same rule as above for when the lookup query itself failed, but without the
				' update fallback.
				If (intVoorraad <> 0) And (OnlyAddKnownArt = False) Then
					tmpSucces = dbTempDatabase.ExecuteQuery("insert into Voorraad (Artikelnr, ScanAantal, Voorraad, TechnVoorraad, ConsigVoorraad, BeginVoorraad, GeresVoorraad, Naam1, Naam2) values('" & SqlTekst(strArtNr) & "', 0, " & Str(intVoorraad) & "," & Str(intTechnVoorraad) & "," & Str(intConsigVoorraad) & "," & Str(intBeginVoorraad) & "," & Str(intGeresVoorraad) & ",'" & SqlTekst(strArtNaam1) & "','" & SqlTekst(strArtNaam2) & "')")
				End If
				dbTempDatabase.CloseConnection()
			End If
		Else
			tmpSucces = False
		End If
		
		ArtikelVanPervasive = tmpSucces
	End Function
	
	' Lees een Lev_Inv.dat file in en sla deze op in de database
	Public Function LeesDataFile(ByVal sDataFile As String, ByRef lbLineCount As Label, ByRef lbAdjusted As Label, ByRef lbEmpty As Label, ByRef lbError As Label, ByVal iIsbnVer As Integer) As Long
		Dim iAantal As Integer
		Dim lRegelNr, lLeeg, lGewijzigd, lFouten As Long
		Dim sTekstRegel As String
		' Last article number that HoogScanOp accepted; a following line that starts with + or -
		' adjusts this article instead of naming one.
		Dim sAdjustedRow As String
		
		lRegelNr = 0
		lLeeg = 0
		lGewijzigd = 0
		lFouten = 0
		Try
			Dim objReader As New System.IO.StreamReader(sDataFile)
			Do While objReader.Peek() >= 0
				
				' Each line holds either an article number, optionally followed by a quantity in
				' brackets, or a signed correction such as -2.
				sTekstRegel = Trim(objReader.ReadLine())
				Inc(lRegelNr, 1)
				lbLineCount.Text = Str(lRegelNr)
				' Through ByRef, ExtractNumber also strips the bracketed quantity from
				' sTekstRegel: "12345 (3)" gives 3 and leaves "12345", while a line without
				' brackets counts as one scan.
				iAantal = ExtractNumber(sTekstRegel)
				' Haal spaties weg
				sTekstRegel = Replace(sTekstRegel, " ", "")
				If sTekstRegel <> "" Then
					' Example: after 12345 was stored, the line "-2" subtracts 2 from 12345 and
					' "+4" adds 4 to it.
					If (VB.Left(sTekstRegel, 1) = "+") Or (VB.Left(sTekstRegel, 1) = "-") Then
						Try
							If (VB.Left(sTekstRegel, 1) = "-") Then
								iAantal = -1 * CInt(Val(VB.Mid(sTekstRegel, 2)))
							Else
								iAantal = Val(VB.Mid(sTekstRegel, 2))
							End If
							sTekstRegel = sAdjustedRow
						Catch vbExc As System.Exception
							' A number that cannot be converted still points at the previous
							' article, but with 0, so the line leaves the count unchanged.
							sTekstRegel = sAdjustedRow
							iAantal = 0
						End Try
					End If
					If HoogScanOp(sTekstRegel, iAantal) Then
						' Remembered only on success, so a correction after a failed line goes to
						' the last good article.
						sAdjustedRow = sTekstRegel
						Inc(lGewijzigd, 1)
						lbAdjusted.Text = "Aangepast:" & Str(lGewijzigd)
						' DoEvents lets the form repaint the counters while a long file is read.
						System.Windows.Forms.Application.DoEvents()
					Else
						Inc(lFouten, 1)
						lbError.Text = "Fouten:" & Str(lFouten)
						System.Windows.Forms.Application.DoEvents()
					End If
				Else
					Inc(lLeeg, 1)
					lbEmpty.Text = "Leeg:" & Str(lLeeg)
					System.Windows.Forms.Application.DoEvents()
				End If
			Loop 
			objReader.Close()
		Catch vbExc As System.Exception
			' Any exception, such as a missing file, ends the whole read, and rows written before
			' it stay in the table.
			MsgBox("Fout tijdens lezen: " & vbExc.Message)
			System.Windows.Forms.Application.DoEvents()
		End Try
		
		' Reached on both the normal and the error path, so the temp connection is closed either
		' way.
		dbTempDatabase.CloseConnection()
	End Function
	
	''' <summary>
	''' Returns the quantity at the end of a line in the form "text (n)" and cuts that part off
	''' sInput; it returns 1 and leaves sInput as it is when there is no such part or n is 0 or not
	''' a number.
	''' </summary>
	Public Function ExtractNumber(ByRef sInput As String) As Integer
		Dim iStart, iAantal As Integer
		
		If VB.Right(sInput, 1) = ")" Then
			iStart = InStrRev(sInput, " (")
			' iStart > 1 requires text before the bracket, and the length test requires at least
			' one character inside it. For "ABC (12)": length 8, " (" at 4, so 8-2-4 = 2
			' characters from position 6 give "12".
			If iStart > 1 And (Len(sInput) - 2 - iStart) > 0 Then
				iAantal = Val(Mid(sInput, iStart + 2, Len(sInput) - 2 - iStart))
				If iAantal <> 0 Then
					' Keeps only the text before the space, here "ABC".
					sInput = VB.Left(sInput, iStart - 1)
					ExtractNumber = iAantal
				Else
					ExtractNumber = 1
				End If
			Else
				ExtractNumber = 1
			End If
		Else
			ExtractNumber = 1
		End If
	End Function
	
	''' <summary>
	''' Looks up every temp row still at Gevonden 0 in Brivator by article number and fills in its
	''' stock figures and names.
	''' </summary>
	Public Sub GetExtraDescriptions(ByVal bConsignatie As Boolean)
		Dim strArtNaam1, strArtNaam2, strSQLExtend, strSQL As String
		Dim iBeg, iTech, iCons, iGrsv, iTot As Long
		Dim i As Integer
		Dim strNietGevondenNr() As String
		Dim lRCount As Integer
		Dim strArtNr As String
		
		' With consignment the total is begin plus technical stock; otherwise consignment stock is
		' subtracted as well, so 10 + 2 - 3 = 9.
		If bConsignatie = True Then
			strSQLExtend = "ArtikelOmzet.ArtOmzBeginVrd + ArtikelOmzet.ArtOmzTechnVrd"
		Else
			strSQLExtend = "ArtikelOmzet.ArtOmzBeginVrd + ArtikelOmzet.ArtOmzTechnVrd - ArtikelOmzet.ArtOmzConsigVrd"
		End If
		strSQL = "select artikelnr from voorraad where gevonden = 0"
		' The numbers are first copied into an array and the recordset closed, so the temp
		' database is free for the updates in the loop.
		If dbTempDatabase.ExecuteQuery(strSQL) Then
			' Haal alle niet gevonden artikelnummers op uit TempDB
			While dbTempDatabase.rsRecordset.EOF = False
				lRCount = lRCount + 1
				' ReDim to lRCount leaves one spare slot at the end; only indexes 0 to lRCount-1
				' are used.
				ReDim Preserve strNietGevondenNr(lRCount)
				strNietGevondenNr(lRCount - 1) = VB.Trim(dbTempDatabase.rsRecordset.Fields.Item(0).Value.ToString)
				dbTempDatabase.rsRecordset.MoveNext()
			End While
			dbTempDatabase.CloseRecordSet()
		End If
		For i = 0 To lRCount - 1
			strArtNr = strNietGevondenNr(i)
			strSQL = "select Artikel.ArtCodeVerk, Artikel.ArtNaam1, Artikel.ArtNaam2, ArtikelOmzet.ArtOmzBeginVrd, ArtikelOmzet.ArtOmzTechnVrd, ArtikelOmzet.ArtOmzConsigVrd, ArtikelOmzet.ArtOmzGrsvVrd, (" & strSQLExtend & ") as TotaalVoorraad from Artikel, ArtikelOmzet where Artikel.ArtCodeVerk = ArtikelOmzet.ArtCodeVerk AND Artikel.ArtCodeVerk='" & SqlTekst(strArtNr) & "'"
			If dbBrivatorDatabase.ExecuteQuery(strSQL) Then
				If dbBrivatorDatabase.rsRecordset.EOF = False Then
					' NULL columns become an empty name or 0, so the update always gets a value.
					strArtNaam1 = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(1)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(1).Value))
					strArtNaam2 = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(2)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(2).Value))
					iBeg = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(3)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(3).Value)))
					iTech = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(4)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(4).Value)))
					iCons = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(5)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(5).Value)))
					iGrsv = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(6)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(6).Value)))
					iTot = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(7)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(7).Value)))
					
					' Gevonden is not changed here, so these rows keep 0.
					If dbTempDatabase.ExecuteQuery("update Voorraad set Voorraad=" & Str(iTot) & ",Naam1='" & SqlTekst(strArtNaam1) & "',Naam2='" & SqlTekst(strArtNaam2) & "', TechnVoorraad=" & Str(iTech) & ", ConsigVoorraad=" & Str(iCons) & ", BeginVoorraad=" & Str(iBeg) & ", GeresVoorraad=" & Str(iGrsv) & " where Artikelnr ='" & SqlTekst(strArtNr) & "'") Then
					Else
						MsgBox("Niet bijgewerkt!")
					End If
					dbBrivatorDatabase.CloseRecordSet()
				End If
			End If
		Next 
	End Sub
	
	' Lees de artikelnummers uit de pervasive database van Brivator
	Public Function LeesPervasiveArtikelen(ByVal bOnlyAddKnownArt As Boolean, ByVal bConsignatie As Boolean, ByRef lbFound As Label, ByRef lbCount As Label, Optional ByVal bWithCriteria As Boolean = False, Optional ByVal sWhere As String = "") As Long
		' Walks the Brivator articles, optionally narrowed by sWhere, and merges each one into the
		' temp Voorraad table, marking the rows it writes with Gevonden 1.
		Dim strArtNr, strArtNaam1, strArtNaam2, strSQLExtend, strSQL As String
		Dim iBeg, iTech, iCons, iGrsv, iTot As Long
		Dim tmpSucces As Boolean

		If bConsignatie = True Then
			strSQLExtend = "ArtikelOmzet.ArtOmzBeginVrd + ArtikelOmzet.ArtOmzTechnVrd"
		Else
			strSQLExtend = "ArtikelOmzet.ArtOmzBeginVrd + ArtikelOmzet.ArtOmzTechnVrd - ArtikelOmzet.ArtOmzConsigVrd"
		End If
		If sWhere <> "" Then
			' sWhere goes into the query as raw SQL inside brackets, so it must be a complete
			' condition on Artikel or ArtikelOmzet columns.
			strSQL = "select Artikel.ArtCodeVerk, Artikel.ArtNaam1, Artikel.ArtNaam2, ArtikelOmzet.ArtOmzBeginVrd, ArtikelOmzet.ArtOmzTechnVrd, ArtikelOmzet.ArtOmzConsigVrd, ArtikelOmzet.ArtOmzGrsvVrd, (" & strSQLExtend & ") as TotaalVoorraad from Artikel, ArtikelOmzet where Artikel.ArtCodeVerk = ArtikelOmzet.ArtCodeVerk AND (" & sWhere & ")"
		Else
			strSQL = "select Artikel.ArtCodeVerk, Artikel.ArtNaam1, Artikel.ArtNaam2, ArtikelOmzet.ArtOmzBeginVrd, ArtikelOmzet.ArtOmzTechnVrd, ArtikelOmzet.ArtOmzConsigVrd, ArtikelOmzet.ArtOmzGrsvVrd, (" & strSQLExtend & ") as TotaalVoorraad from Artikel, ArtikelOmzet where Artikel.ArtCodeVerk = ArtikelOmzet.ArtCodeVerk"
		End If
		If dbBrivatorDatabase.ExecuteQuery(strSQL) Then
			While dbBrivatorDatabase.rsRecordset.EOF = False
				tmpSucces = False
				' Column 0 is the article code; rows with an empty or NULL code are counted in
				' neither label.
				strArtNr = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(0)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(0).Value))
				If strArtNr <> "" Then
					' The count lives in the label text: Val reads the current number and Str
					' writes it back, so the label must start empty or numeric.
					lbCount.Text = Str(Val(lbCount.Text) + 1)
					If dbTempDatabase.ExecuteQuery("select Artikelnr, ScanAantal from Voorraad where Artikelnr = '" & SqlTekst(strArtNr) & "'") Then
						' Not yet in the temp table, so this article has stock but no scan.
						If dbTempDatabase.rsRecordset.EOF = True Then
							Try
								iTot = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(7)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(7).Value)))   'TotaalVoorraad
							Catch
								iTot = 0
							End Try
							' Added only with a nonzero total stock and when unknown articles are
							' allowed; rows added here get ScanAantal 0 and Gevonden 1.
							If (iTot <> 0) And (bOnlyAddKnownArt = False) Then
								strArtNaam1 = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(1)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(1).Value))
								strArtNaam2 = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(2)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(2).Value))
								iBeg = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(3)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(3).Value)))
								iTech = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(4)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(4).Value)))
								iCons = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(5)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(5).Value)))
								iGrsv = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(6)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(6).Value)))
								tmpSucces = dbTempDatabase.ExecuteQuery("insert into Voorraad (Artikelnr, ScanAantal, Voorraad, TechnVoorraad, ConsigVoorraad, BeginVoorraad, GeresVoorraad, Naam1, Naam2, Gevonden) values('" & SqlTekst(strArtNr) & "', 0, " & Str(iTot) & "," & Str(iTech) & "," & Str(iCons) & "," & Str(iBeg) & "," & Str(iGrsv) & ",'" & SqlTekst(strArtNaam1) & "','" & SqlTekst(strArtNaam2) & "', 1)")
								If tmpSucces = False Then
									tmpSucces = dbTempDatabase.ExecuteQuery("update Voorraad set Voorraad=" & Str(iTot) & ",Naam1='" & SqlTekst(strArtNaam1) & "',Naam2='" & SqlTekst(strArtNaam2) & "', TechnVoorraad=" & Str(iTech) & ", ConsigVoorraad=" & Str(iCons) & ", BeginVoorraad=" & Str(iBeg) & ", GeresVoorraad=" & Str(iGrsv) & ", Gevonden=1 where Artikelnr ='" & SqlTekst(strArtNr) & "'")
								End If
							End If
						Else
							' Already scanned, so the figures are always refreshed and Gevonden
							' set to 1, whatever the stock.
							strArtNaam1 = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(1)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(1).Value))
							strArtNaam2 = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(2)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(2).Value))
							iBeg = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(3)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(3).Value)))
							iTech = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(4)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(4).Value)))
							iCons = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(5)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(5).Value)))
							iGrsv = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(6)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(6).Value)))
							iTot = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(7)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(7).Value)))
							tmpSucces = dbTempDatabase.ExecuteQuery("update Voorraad set Voorraad=" & Str(iTot) & ",Naam1='" & SqlTekst(strArtNaam1) & "',Naam2='" & SqlTekst(strArtNaam2) & "', TechnVoorraad=" & Str(iTech) & ", ConsigVoorraad=" & Str(iCons) & ", BeginVoorraad=" & Str(iBeg) & ", GeresVoorraad=" & Str(iGrsv) & ", Gevonden = 1 where Artikelnr ='" & SqlTekst(strArtNr) & "'")
						End If
					Else
						' The lookup failed, so the same insert rule applies, without the update
						' fallback.
						Try
							iTot = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(7)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(7).Value)))   'TotaalVoorraad
						Catch
							iTot = 0
						End Try
						If (iTot <> 0) And (bOnlyAddKnownArt = False) Then
							strArtNaam1 = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(1)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(1).Value))
							strArtNaam2 = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(2)), "", ConvPervArtNr(dbBrivatorDatabase.rsRecordset.Fields.Item(2).Value))
							iBeg = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(3)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(3).Value)))
							iTech = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(4)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(4).Value)))
							iCons = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(5)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(5).Value)))
							iGrsv = IIf(IsDBNull(dbBrivatorDatabase.rsRecordset.Fields.Item(6)), 0, Val(CStr(dbBrivatorDatabase.rsRecordset.Fields.Item(6).Value)))
							tmpSucces = dbTempDatabase.ExecuteQuery("insert into Voorraad (Artikelnr, ScanAantal, Voorraad, TechnVoorraad, ConsigVoorraad, BeginVoorraad, GeresVoorraad, Naam1, Naam2, Gevonden) values('" & SqlTekst(strArtNr) & "', 0, " & Str(iTot) & "," & Str(iTech) & "," & Str(iCons) & "," & Str(iBeg) & "," & Str(iGrsv) & ",'" & SqlTekst(strArtNaam1) & "','" & SqlTekst(strArtNaam2) & "', 1)")
						End If
					End If
				Else
					tmpSucces = False
				End If

				' lbFound counts rows written to the temp table, and lbCount counts every article
				' with a code.
				If tmpSucces = True Then
					lbFound.Text = Str(Val(lbFound.Text) + 1)
					System.Windows.Forms.Application.DoEvents()
				Else
					System.Windows.Forms.Application.DoEvents()
				End If

				dbBrivatorDatabase.rsRecordset.MoveNext()
			End While
			dbBrivatorDatabase.CloseConnection()
		Else
			dbTempDatabase.CloseConnection()
			MsgBox("Kan de Brivator artikelen niet inlezen")
		End If
		' With a filter, scanned articles outside it stay at Gevonden 0, so their details are
		' fetched one by one afterwards.
		If sWhere <> "" Then
			GetExtraDescriptions(bConsignatie)
		End If
	End Function

	' Haal alle regels weg waar de voorraadhoeveelheid gelijk is aan de gescande hoeveelheid.
	Public Function VerwijderGelijken() As Boolean
		Dim tmpSucces As Boolean
		
		' What remains are the rows where scan and stock differ, such as Voorraad 5 with
		' ScanAantal 3.
		tmpSucces = dbTempDatabase.ExecuteQuery("Delete from voorraad where voorraad = scanaantal")
		VerwijderGelijken = tmpSucces
	End Function
	
	''' <summary>
	''' Books one stock difference for an article as an order line through cOrder and adds its
	''' amount to the shared VAT totals; returns the insertInkoopOrderRegel result, or 0 when the
	''' article is not found.
	''' </summary>
	Public Function CorrectProduct(ByVal sOrderNumber As String, ByVal sProductNumber As String, ByVal iVerschil As Long, ByVal iLineNumber As Long, ByVal sBoekjaar As Short, ByVal sPeriode As Short) As Long
		
		Dim bSucces As Boolean
		Dim dbPervasiveDB As New cDatabase
		Dim OrderClass As New cOrder
		Dim sSQL As String
		Dim iBTWTarief, iBTWmode, iGroepsCode, iTariefcode As Short
		Dim iPositie, iVerkoopsoort, iLaagwaarde As Short
		Dim iOrden, iBestel, iLevorden As Single
		Dim sArtNaam, sKredNaam, sKredNr, sArtNr, sMemo, sLaatFact As String
		
		sSQL = "select ArtPrijs4, ArtCodeVerk, ArtCodeInk, ArtNaam1, ArtNaam2, ArtLevCode1, ArtBtwMode, ArtBtw, ArtGroepsCode, ArtCatalogus, ArtBoekSoort, ArtEenheid from artikel where artCodeVerk = '" & SqlTekst(Trim(sProductNumber)) & "'"
		
		' A separate connection object with Brivator's connection string, so the shared Brivator
		' recordset is left as it is.
		dbPervasiveDB.sConnectionstring = dbBrivatorDatabase.sConnectionstring
		bSucces = dbPervasiveDB.ExecuteQuery(sSQL)
		If dbPervasiveDB.rsRecordset.EOF = False Then
			sMemo = "VOORRAAD"
			iPositie = 4 ' Voorraad
			' The amount is ArtPrijs4 times the difference: price 2.50 and difference -4 give -10,
			' so a shortage books a negative amount.
			iOrden = CSng(dbPervasiveDB.rsRecordset.Fields.Item(0).Value) * iVerschil
			iBestel = iVerschil
			iLevorden = iVerschil
			iVerkoopsoort = 99 'Void Verkoop Order
			' Fields are read by position in the select list, so reordering its columns changes
			' which variable each value lands in.
			sArtNr = dbPervasiveDB.rsRecordset.Fields.Item(1).Value
			sKredNr = dbPervasiveDB.rsRecordset.Fields.Item(2).Value
			' Both names are joined by a space and cut to 60 characters.
			sArtNaam = Left(Trim(Trim(dbPervasiveDB.rsRecordset.Fields.Item(3).Value) & " " & Trim(dbPervasiveDB.rsRecordset.Fields.Item(4).Value)), 60)
			sKredNaam = dbPervasiveDB.rsRecordset.Fields.Item(5).Value
			iBTWmode = dbPervasiveDB.rsRecordset.Fields.Item(6).Value
			iBTWTarief = dbPervasiveDB.rsRecordset.Fields.Item(7).Value
			iLaagwaarde = dbPervasiveDB.rsRecordset.Fields.Item(8).Value
			iGroepsCode = dbPervasiveDB.rsRecordset.Fields.Item(9).Value
			iTariefcode = dbPervasiveDB.rsRecordset.Fields.Item(10).Value
			sLaatFact = dbPervasiveDB.rsRecordset.Fields.Item(11).Value
			' The amount includes VAT: tariff 1 splits 106 into 100 net and 6 VAT, tariff 2 splits
			' 119 into 100 and 19, and tariff 0 goes to the no-VAT total; any other tariff only
			' reaches fKdBrFactTot.
			Select Case iBTWTarief
				Case 0
					fKdTotBTWgeen = fKdTotBTWgeen + iOrden
				Case 1
					fKdTotBTWLaag = fKdTotBTWLaag + iOrden / 1.06
					fKdBrBTWLaag = fKdBrBTWLaag + ((iOrden / 1.06) * 0.06)
					
				Case 2
					fKdTotBTWHoog = fKdTotBTWHoog + iOrden / 1.19
					fKdBrBTWHoog = fKdBrBTWHoog + ((iOrden / 1.19) * 0.19)
			End Select
			' These totals are not local and are not reset here, so they keep adding up over all
			' calls.
			fKdBrFactTot = fKdBrFactTot + iOrden
			CorrectProduct = OrderClass.insertInkoopOrderRegel(sOrderNumber, sMemo, iLineNumber, sBoekjaar, sPeriode, iPositie, iOrden, iBestel, iLevorden, iVerkoopsoort, sArtNr, sKredNr, sArtNaam, sKredNaam, sLaatFact, iBTWmode, iBTWTarief, iLaagwaarde, iGroepsCode, iTariefcode)
		Else
			CorrectProduct = 0
		End If
		' Both helper objects are disposed on the found and not-found paths.
		dbPervasiveDB.Dispose()
		OrderClass.Dispose()
	End Function
End Class
