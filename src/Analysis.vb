''' <summary>
''' Holds small game helper types: a six-slot record preset to -1, a tally of combat outcomes,
''' growable coordinate and unit lists, an order result, and a keyed list of parallel arrays.
''' CombatAnalysis reads the finished combat in game.TempCombat and adds each participant's outcome
''' into two counters, one per side and one per unit-list entry. The list classes share one
''' convention: a counter holding the last used index, -1 when empty. Their arrays are resized with
''' ReDim Preserve as entries are added or removed.
''' </summary>
Public Class Neighbours
	Public data(5) As Integer
    Public Sub New()
        Dim i As Integer
        For i = 0 To 5
            data(i) = -1
        Next i
    End Sub
End Class
Public Class CombatAnalysis
	''' <summary>
	''' Indexed by side (IAttacker, 0 or 1), then unit group (0 to 39, with 40 as the all-groups
	''' total), then the outcome category described for ustats. Nothing resets it, so repeated
	''' analyse calls keep accumulating.
	''' </summary>
	Public stats(1, 40, 7) As Integer
	''' <summary>
	''' Same layout as stats, but the first index is the participant's IUlistNr rather than its
	''' side.
	''' </summary>
	Public ustats(99, 40, 7) As Integer '0=broken,1=retreat,2=normalkill,3=?,4=TotalKilled,5=total retreat,6=total unknown, 7=total fightnum
	Public game As GameClass
	''' <summary>
	''' analyse dereferences game, so a GameClass must be supplied before it is called.
	''' </summary>
	Public Sub New(Optional ByVal tgame As GameClass = Nothing)
		game = tgame
	End Sub
	''' <summary>
	''' Classifies every IList entry by precedence: killed, then retreated, then ordered to retreat
	''' without having done so, otherwise unknown. Each case bumps the category in the group row and
	''' row 40, and the fight count (7) in the group row only.
	''' </summary>
	Public Sub analyse(ByVal attlog As Boolean, ByVal deflog As Boolean)
		Dim i, ureg, areg, ugroup, pnr, ulistnr, uattacker, usftype As Integer
		Dim msg As String
		areg = game.TempCombat.AttackerRegime
		ureg = game.TempCombat.DefenderRegime
		Dim j As Integer
		For j = 0 To game.TempCombat.ICounter
			pnr = game.TempCombat.IList(j).IAttacker
			ulistnr = game.TempCombat.IList(j).IUlistNr
			usftype = game.TempCombat.IList(j).ISFType
			' The unit group comes from the participant's SF type and selects the middle index; it
			' must be 0 to 39 for the arrays.
			ugroup = game.Data.SFTypeObj(usftype).UnitGroup
			If game.TempCombat.IList(j).IKilled > 0 Then
				stats(pnr, ugroup, 4) += 1
				stats(pnr, 40, 4) += 1
				stats(pnr, ugroup, 7) += 1
				ustats(ulistnr, ugroup, 4) += 1
				ustats(ulistnr, 40, 4) += 1
				ustats(ulistnr, ugroup, 7) += 1
			ElseIf game.TempCombat.IList(j).IRetreated = 1 Then
				stats(pnr, ugroup, 1) += 1
				stats(pnr, 40, 1) += 1
				stats(pnr, ugroup, 7) += 1
				ustats(ulistnr, ugroup, 1) += 1
				ustats(ulistnr, 40, 1) += 1
				ustats(ulistnr, ugroup, 7) += 1
			ElseIf game.TempCombat.IList(j).IRetreat > 0 And game.TempCombat.IList(j).IRetreated = 0 Then
				stats(pnr, ugroup, 5) += 1
				stats(pnr, 40, 5) += 1
				stats(pnr, ugroup, 7) += 1
				ustats(ulistnr, ugroup, 5) += 1
				ustats(ulistnr, 40, 5) += 1
				ustats(ulistnr, ugroup, 7) += 1
			Else
				'Unknown, but have to add something
				stats(pnr, ugroup, 6) += 1
				stats(pnr, 40, 6) += 1
				stats(pnr, ugroup, 7) += 1
				ustats(ulistnr, ugroup, 6) += 1
				ustats(ulistnr, 40, 6) += 1
				ustats(ulistnr, ugroup, 7) += 1
			End If
			' An entry passing this test has IKilled, IRetreated and IRetreat all zero, so it also
			' fell into the unknown case above. Category 7 therefore rises by two for it.
			If game.TempCombat.IList(j).IBreakTrough > 0 And game.TempCombat.IList(j).IRetreated = 0 And game.TempCombat.IList(j).IKilled = 0 And game.TempCombat.IList(j).IRetreat = 0 Then
				stats(pnr, ugroup, 0) += 1
				stats(pnr, 40, 0) += 1
				stats(pnr, ugroup, 7) += 1
				ustats(ulistnr, ugroup, 0) += 1
				ustats(ulistnr, 40, 0) += 1
				ustats(ulistnr, ugroup, 7) += 1
			End If
        Next j
		Dim k As Integer
		For j = 0 To game.TempCombat.UCounter
			k = 0
			' k = 1 skips the entry: defenders when deflog is off, attackers when attlog is off,
			' and every entry while BattleEnded is zero or below.
			If game.TempCombat.UList(j).Uattacker = 0 And deflog = False Then k = 1
			If game.TempCombat.UList(j).Uattacker = 1 And attlog = False Then k = 1
			If game.TempCombat.BattleEnded <= 0 Then k = 1
			If k = 0 Then
				' Uses the UList index j as the first ustats index, the same index space as
				' IUlistNr, and adds the row-40 totals of categories 4 and 2.
				i = ustats(j, 40, 4) + ustats(j, 40, 2)
				' Str gives non-negative numbers a leading space, so the text holds double spaces,
				' e.g. "Lost  3 troops in combat at  4, 7".
				msg = "Lost " & Str(i) & " troops in combat at " & Str(game.TempCombat.CombatTarget.x) & "," & Str(game.TempCombat.CombatTarget.y)
			End If
        Next j
    End Sub
End Class
Public Class CoordList
    Public counter As Integer
    Public coord(999) As Coordinate
    Public active As Boolean
	Public Sub New()
		counter = -1
		active = False
	End Sub
	Public Sub AddCoord(ByVal x As Integer, ByVal y As Integer)
        active = True
        ' Growth starts once counter reaches UBound: with coord(0 To 999), adding index 999
        ' expands it to coord(0 To 1999), keeping one spare slot.
        counter += 1
        If counter > UBound(coord) - 1 Then
            ReDim Preserve coord(UBound(coord) + 1000)
        End If
        coord(counter).x = x
        coord(counter).y = y
        coord(counter).onmap = True
    End Sub
    Public Sub DeActivate()
        active = False
    End Sub
    ''' <summary>
    ''' Shifts later entries down one place, so indices above nr shift, then shrinks the array to
    ''' exactly counter. The next AddCoord sees counter beyond UBound - 1 and adds 1000 slots again.
    ''' </summary>
    Public Sub RemoveCoord(ByVal nr As Integer)
        Dim i As Integer
        If nr < counter Then
            For i = nr To counter - 1
                coord(i) = coord(i + 1)
            Next i
        End If
        counter -= 1
        ReDim Preserve coord(counter)
    End Sub
    Public Function Exists(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim i As Integer
        ' Also covers an empty list reached through RemoveCoord, where the array is empty.
        If counter = -1 Then Return False
        For i = 0 To counter
            If coord(i).x = x And coord(i).y = y Then Return True
        Next i
        Return False
	End Function
End Class
Public Class OrderResult
	Public OK As Boolean
	Public ErrorString As String
	Public Data As Integer
    ''' <summary>
    ''' Each result gets its own empty, inactive CoordList.
    ''' </summary>
    Public CList As New CoordList
	''' <summary>
	''' The -1 defaults on the battle fields mean no value was set.
	''' </summary>
	Public BattleUnit As Integer = -1
    Public BattleX As Integer = -1
    Public BattleY As Integer = -1
End Class
Public Class SimpleList
    ''' <summary>
    ''' Last used index across all seven parallel arrays. The arrays start with one slot while
    ''' Counter is -1, so slot 0 is not an entry.
    ''' </summary>
    Public Counter As Integer
    Public Id(0) As Integer
	Public Weight(0) As Integer
    Public Data1(0) As Integer
    Public Data2(0) As Integer
    Public Data3(0) As Integer
    Public Data4(0) As Integer
	Public Data5(0) As Integer
    Public Sub New()
        Counter = -1
    End Sub
    ''' <summary>
    ''' Removes only the first entry whose Id equals tid. Unknown ids are ignored; at Counter -1 the
    ''' arrays become empty.
    ''' </summary>
    Public Sub Remove(ByVal tid As Integer)
        Dim i, h As Integer
        h = FindNr(tid)
        If h = -1 Then Exit Sub
        If h < Counter Then
            For i = h To Counter - 1
                Id(i) = Id(i + 1)
                Weight(i) = Weight(i + 1)
                Data1(i) = Data1(i + 1)
                Data2(i) = Data2(i + 1)
                Data3(i) = Data3(i + 1)
                Data4(i) = Data4(i + 1)
                Data5(i) = Data5(i + 1)
            Next i
        End If
        Counter -= 1
        ReDim Preserve Id(Counter)
        ReDim Preserve Weight(Counter)
        ReDim Preserve Data1(Counter)
        ReDim Preserve Data2(Counter)
        ReDim Preserve Data3(Counter)
        ReDim Preserve Data4(Counter)
        ReDim Preserve Data5(Counter)
    End Sub
    ''' <summary>
    ''' Upsert keyed on Id: an existing Id has all its values overwritten in place, otherwise every
    ''' array grows by one. FindNr is called with only tid, so the Data fields play no part in the
    ''' match.
    ''' </summary>
    Public Sub Add(ByVal tid As Integer, ByVal tweight As Integer, Optional ByVal tdata1 As Integer = 0, Optional ByVal tdata2 As Integer = 0, Optional ByVal tdata3 As Integer = 0, Optional ByVal tdata4 As Integer = 0, Optional ByVal tdata5 As Integer = 0)
        Dim h As Integer
        If FindNr(tid) > -1 Then
            h = FindNr(tid)
            Id(h) = tid
            Weight(h) = tweight
            Data1(h) = tdata1
            Data2(h) = tdata2
            Data3(h) = tdata3
            Data4(h) = tdata4
			Data5(h) = tdata5
		Else
            Counter += 1
            ReDim Preserve Id(Counter)
            ReDim Preserve Weight(Counter)
            ReDim Preserve Data1(Counter)
            ReDim Preserve Data2(Counter)
            ReDim Preserve Data3(Counter)
            ReDim Preserve Data4(Counter)
			ReDim Preserve Data5(Counter)
            Id(Counter) = tid
            Weight(Counter) = tweight
            Data1(Counter) = tdata1
            Data2(Counter) = tdata2
            Data3(Counter) = tdata3
            Data4(Counter) = tdata4
			Data5(Counter) = tdata5
        End If
    End Sub
    ''' <summary>
    ''' An argument of -1 is a wildcard for that field, and the first index matching every
    ''' non-wildcard field is returned, or -1. E.g. FindNr(-1, 5) finds the first entry with Data1 =
    ''' 5. A stored value of -1 is only found through the wildcard.
    ''' </summary>
    Public Function FindNr(ByVal tid As Integer, Optional ByVal tdata1 As Integer = -1, Optional ByVal tdata2 As Integer = -1, Optional ByVal tdata3 As Integer = -1, Optional ByVal tdata4 As Integer = -1) As Integer
        Dim i, j, k, l, m, n As Integer
        If Counter < 0 Then Return -1
        For i = 0 To Counter
            k = 0
            j = 0
            l = 0
            m = 0
            n = 0
            If Id(i) = tid Or tid = -1 Then j = 1
            If Data1(i) = tdata1 Or tdata1 = -1 Then k = 1
            If Data2(i) = tdata2 Or tdata2 = -1 Then l = 1
            If Data3(i) = tdata3 Or tdata3 = -1 Then m = 1
            If Data4(i) = tdata4 Or tdata4 = -1 Then n = 1
            If j = 1 And k = 1 And l = 1 And m = 1 And n = 1 Then
                Return i
            End If
        Next i
        Return -1
    End Function
	''' <summary>
	''' Ascending by Weight, moving all seven fields together. It swaps only when strictly greater,
	''' so equal weights keep their order. Weights 3,1,2 become 1,3,2, then 1,2,3 on the first pass,
	''' and the Counter passes guarantee completion.
	''' </summary>
	Public Sub Sort()
		'Bubblesort
		If Counter < 1 Then Exit Sub
		Dim i, j, d1, d2, d3, d4, d5, tid, tweight As Integer
		For j = 0 To Counter - 1
			For i = 0 To Counter - 1
				If Weight(i) > Weight(i + 1) Then
					tweight = Weight(i + 1)
					tid = Id(i + 1)
					d1 = Data1(i + 1)
					d2 = Data2(i + 1)
					d3 = Data3(i + 1)
					d4 = Data4(i + 1)
					d5 = Data5(i + 1)
					Weight(i + 1) = Weight(i)
					Id(i + 1) = Id(i)
					Data1(i + 1) = Data1(i)
					Data2(i + 1) = Data2(i)
					Data3(i + 1) = Data3(i)
					Data4(i + 1) = Data4(i)
					Data5(i + 1) = Data5(i)
					Weight(i) = tweight
					Id(i) = tid
					Data1(i) = d1
					Data2(i) = d2
					Data3(i) = d3
					Data4(i) = d4
					Data5(i) = d5
				End If
			Next i
		Next j
    End Sub
End Class
Public Class UnitList
	Public counter As Integer
	Public unr(0) As Integer
	Public data(0) As Integer
	Public Sub New()
      counter = -1
	End Sub
	''' <summary>
	''' Appends without checking, so one unit number may appear more than once.
	''' </summary>
	Public Sub add(ByVal tunr As Integer, Optional ByVal tdata As Integer = -1)
		counter += 1
		ReDim Preserve unr(counter)
		ReDim Preserve data(counter)
		unr(counter) = tunr
		data(counter) = tdata
	End Sub
	''' <summary>
	''' The scan keeps overwriting j, so with duplicates only the last occurrence is removed.
	''' </summary>
	Public Sub remove(ByVal tunr As Integer)
		Dim i, j As Integer
		If counter > -1 Then
			j = -1
			For i = 0 To counter
				If unr(i) = tunr Then j = i
			Next i
			If j > -1 Then
				If j < counter Then
					For i = j To counter - 1
						unr(i) = unr(i + 1)
						data(i) = data(i + 1)
					Next i
				End If
				counter -= 1
				ReDim Preserve unr(counter)
				ReDim Preserve data(counter)
			End If
		End If
	End Sub
	''' <summary>
	''' Scans the whole list and reports whether any entry holds tunr.
	''' </summary>
	Public Function CheckIfPresent(ByVal tunr As Integer) As Boolean
		Dim i, j As Integer
		If counter > -1 Then
			j = -1
			For i = 0 To counter
				If unr(i) = tunr Then j = i
			Next i
			If j > -1 Then Return True
			Return False
		Else
			Return False
		End If
	End Function
End Class
