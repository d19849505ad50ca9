''' <summary>
''' A subformation type: name, artwork, combat and movement values, staff, carrying and supply use.
''' Arrays indexed by landscape type, move type or SF type variable run 0..99.
''' </summary>
Public Class SFTypeClass
    Public Name As String = ""
    Public ModelID As Integer
    ''' <summary>
    ''' Starts at 1, while the other numeric fields of this class start at 0.
    ''' </summary>
    Public Ratio As Integer = 1
    Public ReinforcementType As Integer
    ''' <summary>
    ''' Keep it within 0..99, since RiverTypeClass.AttackPenalty holds one entry per unit group with
    ''' upper bound 99.
    ''' </summary>
    Public UnitGroup As Integer
    Public Theater As Integer
    ''' <summary>
    ''' Keep it within 0..99, since the per-move-type arrays RiverTypeClass.MovePenalty and
    ''' RoadTypeClass.MoveCostOverrule have upper bound 99.
    ''' </summary>
    Public MoveType As Integer
    Public Weight As Integer
    Public CarryCap As Integer
    Public ArtRange As Integer
    Public directRange As Integer
    Public Frontage As Integer
    Public PowerPts As Integer
    Public EP As Integer
    Public ReconPts As Integer
    Public ZOCPts As Integer
    Public StackPts As Integer
    Public SupplyUse As Integer
    Public Unique As Boolean
    Public BaseColor As Integer
    Public UsePeopleGraphics As Integer
    Public manpower As Integer
    Public manpowerCarry As Integer
    Public StaffPts As Integer
    Public StaffCombatMod As Integer
    Public StaffMoraleMod As Integer
    Public FuelForMove As Integer
    Public SupplyForAttack As Integer
    Public FuelForAttack As Integer
    Public SupplyForAttackDef As Integer
    Public FuelForAttackDef As Integer
    Public SupplyCarry As Integer
    Public FuelCarry As Integer
    ''' <summary>
    ''' The four single sprite ids start at -1, as RegimeClass's HQSpriteNr and icon sprites do.
    ''' </summary>
    Public PicSpriteID As Integer = -1
    Public SidewaysSpriteID As Integer = -1
    Public SymbolSpriteID As Integer = -1
    Public SymbolSprite2ID As Integer = -1
    Public SymbolGroup As Integer
    Public SymbolWeight As Integer
    Public SymbolOverrule As Boolean
    Public SymbolColBigSpriteID As Integer = -1
    Public SymbolColBigSprite2ID As Integer = -1
    Public SymbolColBigFileName As String = ""
    Public SymbolColBigFileName2 As String = ""
    ''' <summary>
    ''' Starts at -1 with all nine Extra arrays empty, the same start as RegimeClass's
    ''' counter-and-array pairs such as ActionCardCounter with ActionCard.
    ''' </summary>
    Public ExtraCounter As Integer = -1
    Public ExtraCode() As Integer = New Integer() {}
    Public ExtraName() As String = New String() {}
    Public ExtraPicSpriteID() As Integer = New Integer() {}
    Public ExtraSymbolSpriteID() As Integer = New Integer() {}
    Public ExtraSymbolSprite2ID() As Integer = New Integer() {}
    Public ExtraSymbolColBigSpriteID() As Integer = New Integer() {}
    Public ExtraSymbolColBigSprite2ID() As Integer = New Integer() {}
    Public ExtraSymbolColBigFileName() As String = New String() {}
    Public ExtraSymbolColBigFileName2() As String = New String() {}
    ''' <summary>
    ''' Each of these five arrays has 100 entries (upper bound 99), so an index of 100 or more
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Public SFTypeVar(99) As Integer
    Public CombatModAtt(99) As Single
    Public CombatModDef(99) As Single
    Public AttackPower(99) As Integer
    Public DefencePower(99) As Integer
    Public HitPoints As Integer
End Class
