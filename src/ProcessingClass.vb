''' <summary>
''' Orders and turn processing the windows trigger (game.ProcessingObj): going to march move and the
''' location production prognosis. The card rules (PlayCard, PlayCardPreEvent) are in ProcessingClass.CardsAndTurns.vb.
''' </summary>
Partial Public Class ProcessingClass
    Public game As GameClass

    ''' <summary>AP a unit pays to switch to march move.</summary>
    Public Const MarchModeApCost As Integer = 25

    Public Sub New(ByVal tGame As GameClass)
        game = tGame
    End Sub

    ''' <summary>
    ''' Puts the unit in march move (moveMode 1) at a cost of 25 AP from every subformation. Nothing
    ''' happens when it is already in march move or its lowest AP is below 25.
    ''' </summary>
    Public Sub GoToMarchMode(ByVal unr As Integer)
        If unr < 0 Or unr > game.Data.UnitCounter Then Return
        Dim u As UnitClass = game.Data.UnitObj(unr)
        If u.moveMode = 1 Then Return
        If game.HandyFunctionsObj.GetLowestAp(unr) < MarchModeApCost Then Return
        For i As Integer = 0 To u.SFCount
            Dim sf As Integer = u.SFList(i)
            game.Data.SFObj(sf).Ap = Math.Max(0, game.Data.SFObj(sf).Ap - MarchModeApCost)
        Next
        u.moveMode = 1
    End Sub

    ''' <summary>
    ''' Recomputes, for every location of the side on turn, the production points each production line
    ''' is expected to get next turn: the location type's ProdPts, scaled by the structural points left
    ''' (StructuralPts / the type's StructuralPts), shared equally by the lines that produce something.
    ''' Written to LocObj(i).ProdPrognosis(slot); 0 for empty lines and for other regimes' locations.
    ''' </summary>
    Public Sub LocationProductionPrognosis()
        For i As Integer = 0 To game.Data.LocCounter
            Dim l As LocationClass = game.Data.LocObj(i)
            Dim owned As Boolean = False
            If l.X >= 0 And l.Y >= 0 AndAlso l.X <= game.Data.MapObj(0).MapWidth AndAlso l.Y <= game.Data.MapObj(0).MapHeight Then
                owned = game.Data.MapObj(0).HexObj(l.X, l.Y).Regime = game.Data.Turn
            End If
            If l.Type < 0 Or l.Type > game.Data.LocTypeCounter Then owned = False
            Dim pts As Single = 0
            Dim lines As Integer = 0
            If owned Then
                Dim lt As LocationTypeClass = game.Data.LocTypeObj(l.Type)
                pts = lt.ProdPts
                If lt.StructuralPts > 0 Then pts = pts * Math.Max(0, Math.Min(1, l.StructuralPts / lt.StructuralPts))
                For s As Integer = 0 To l.Production.GetUpperBound(0)
                    If l.Production(s) > -1 Then lines += 1
                Next
            End If
            For s As Integer = 0 To l.Production.GetUpperBound(0)
                If owned AndAlso lines > 0 AndAlso l.Production(s) > -1 Then
                    l.ProdPrognosis(s) = CInt(Int(pts / lines))
                Else
                    l.ProdPrognosis(s) = 0
                End If
            Next
        Next
    End Sub
End Class
