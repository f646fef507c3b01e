''' <summary>
''' Builds fixed tables of display text and column descriptions when the module is first used,
''' fetching each string from StringTable by number. ColumnDef is a value type that bundles a name,
''' a title, a size, a kind and a hint, and its constructor overloads fill any omitted fields with
''' defaults. The three label arrays and seven column arrays are public fields, so all callers share
''' the same array instances and see any change to an element. Field initializers run in declaration
''' order, and if any StringTable lookup throws, the first access to any member of the module fails.
''' </summary>
Friend Module LookupTables

    ''' <summary>
    ''' ColumnDef is a Structure, so assigning one copies all five fields. Changing a copy taken
    ''' from an array leaves the array element unchanged, while assigning through the array index
    ''' changes it. A ColumnDef made without a constructor, such as an empty array slot, has Size 0,
    ''' Kind 0 and Nothing in its strings, which no constructor here produces.
    ''' </summary>
    Public Structure ColumnDef
        Public Name As String
        Public Title As String
        Public Size As Integer
        ''' <summary>
        ''' Every constructor sets this field. The tables below use only the values 2, 4 and 6.
        ''' </summary>
        Public Kind As Integer
        Public Hint As String

        ''' <summary>
        ''' This two-argument form gives defaults, so New ColumnDef(n, t) yields Size 0, Kind 2 and
        ''' an empty string in Hint. Most rows in the tables below use it.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal title As String)
            Me.Name = name
            Me.Title = title
            Size = 0
            Kind = 2
            Hint = ""
        End Sub

        ''' <summary>
        ''' This form keeps the same defaults as the two-argument form apart from Size, so Kind
        ''' stays 2 and Hint is an empty string.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal title As String, ByVal size As Integer)
            Me.Name = name
            Me.Title = title
            Me.Size = size
            Kind = 2
            Hint = ""
        End Sub

        ''' <summary>
        ''' Unlike the two- and three-argument forms, this one leaves Hint as Nothing rather than an
        ''' empty string. Code that reads Hint must therefore allow for both.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal title As String, ByVal size As Integer, ByVal kind As Integer)
            Me.Name = name
            Me.Title = title
            Me.Size = size
            Me.Kind = kind
            Hint = Nothing
        End Sub

        ''' <summary>
        ''' Hint is taken as given, so passing Nothing for hint leaves Hint as Nothing.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal title As String, ByVal size As Integer, ByVal kind As Integer, ByVal ikd As Integer, ByVal hint As String)
            Me.Name = name
            Me.Title = title
            Me.Size = size
            Me.Kind = kind
            Me.Hint = hint
        End Sub

    End Structure

    ''' <summary>
    ''' This array holds fifteen entries, each fetched from StringTable when the module initializes,
    ''' so valid indexes run from 0 to 14.
    ''' </summary>
    Public PrimaryLabels() As String = {
            StringTable.GetString(2237),
            StringTable.GetString(2211),
            StringTable.GetString(2385),
            StringTable.GetString(2375),
            StringTable.GetString(2421),
            StringTable.GetString(2403),
            StringTable.GetString(2330),
            StringTable.GetString(117689),
            StringTable.GetString(117679),
            StringTable.GetString(117842),
            StringTable.GetString(117830),
            StringTable.GetString(2537),
            StringTable.GetString(2453),
            StringTable.GetString(2480),
            StringTable.GetString(117864)
        }

    ''' <summary>
    ''' This array holds thirty-four entries. Keys 2574 and 2560 are its second and third entries,
    ''' and they also open TertiaryLabels in the opposite order.
    ''' </summary>
    Public SecondaryLabels() As String = {
            StringTable.GetString(117771),
            StringTable.GetString(2574),
            StringTable.GetString(2560),
            StringTable.GetString(117767),
            StringTable.GetString(117817),
            StringTable.GetString(117813),
            StringTable.GetString(117801),
            StringTable.GetString(117979),
            StringTable.GetString(117974),
            StringTable.GetString(117964),
            StringTable.GetString(117952),
            StringTable.GetString(118014),
            StringTable.GetString(118004),
            StringTable.GetString(117986),
            StringTable.GetString(117913),
            StringTable.GetString(117911),
            StringTable.GetString(117897),
            StringTable.GetString(117893),
            StringTable.GetString(117940),
            StringTable.GetString(117921),
            StringTable.GetString(118100),
            StringTable.GetString(118086),
            StringTable.GetString(118134),
            StringTable.GetString(118114),
            StringTable.GetString(118116),
            StringTable.GetString(118032),
            StringTable.GetString(118020),
            StringTable.GetString(118071),
            StringTable.GetString(118054),
            StringTable.GetString(118225),
            StringTable.GetString(118221),
            StringTable.GetString(118264),
            StringTable.GetString(118256),
            StringTable.GetString(118248)
        }

    ''' <summary>
    ''' This array holds thirty-three entries, one fewer than SecondaryLabels, so the same index is
    ''' not valid in both arrays at the top end.
    ''' </summary>
    Public TertiaryLabels() As String = {
            StringTable.GetString(2560),
            StringTable.GetString(2574),
            StringTable.GetString(118243),
            StringTable.GetString(118172),
            StringTable.GetString(118164),
            StringTable.GetString(118156),
            StringTable.GetString(118200),
            StringTable.GetString(118185),
            StringTable.GetString(118366),
            StringTable.GetString(118349),
            StringTable.GetString(118384),
            StringTable.GetString(118371),
            StringTable.GetString(118297),
            StringTable.GetString(118286),
            StringTable.GetString(118332),
            StringTable.GetString(118319),
            StringTable.GetString(118310),
            StringTable.GetString(118489),
            StringTable.GetString(118480),
            StringTable.GetString(118474),
            StringTable.GetString(118479),
            StringTable.GetString(118523),
            StringTable.GetString(118517),
            StringTable.GetString(118418),
            StringTable.GetString(118421),
            StringTable.GetString(118456),
            StringTable.GetString(118450),
            StringTable.GetString(118435),
            StringTable.GetString(118618),
            StringTable.GetString(118621),
            StringTable.GetString(118613),
            StringTable.GetString(118607),
            StringTable.GetString(118593)
        }

    ''' <summary>
    ''' This table has five rows. The first two pass 0 and 2 explicitly, which matches the Size and
    ''' Kind of the two-argument form used by the last three rows. Because those two rows go through
    ''' the four-argument overload, their Hint is Nothing instead of an empty string.
    ''' </summary>
    Public ColumnDefsA() As ColumnDef = {
            New ColumnDef(StringTable.GetString(118653), StringTable.GetString(118629), 0, 2),
            New ColumnDef(StringTable.GetString(118550), StringTable.GetString(118590), 0, 2),
            New ColumnDef(StringTable.GetString(118568), StringTable.GetString(118736)),
            New ColumnDef(StringTable.GetString(118735), StringTable.GetString(118775)),
            New ColumnDef(StringTable.GetString(118758), StringTable.GetString(118670))}

    ''' <summary>
    ''' This table has six rows. As in ColumnDefsA, the first two rows use the four-argument
    ''' overload and so carry a Nothing Hint, while the other four carry an empty one.
    ''' </summary>
    Public ColumnDefsB() As ColumnDef = {
            New ColumnDef(StringTable.GetString(118713), StringTable.GetString(118689), 0, 2),
            New ColumnDef(StringTable.GetString(114771), StringTable.GetString(114811), 0, 2),
            New ColumnDef(StringTable.GetString(114794), StringTable.GetString(114706)),
            New ColumnDef(StringTable.GetString(114747), StringTable.GetString(114723)),
            New ColumnDef(StringTable.GetString(114909), StringTable.GetString(114885)),
            New ColumnDef(StringTable.GetString(114935), StringTable.GetString(114847))}

    ''' <summary>
    ''' This table has twenty-one rows. Only the fifth row has Kind 4. The first and last rows pass
    ''' Size 0 and Kind 2 through the four-argument overload, so they match the defaults except for
    ''' their Nothing Hint.
    ''' </summary>
    Public ColumnDefsC() As ColumnDef = {
            New ColumnDef(StringTable.GetString(114875), StringTable.GetString(114860), 0, 2),
            New ColumnDef(StringTable.GetString(10934), StringTable.GetString(114852)),
            New ColumnDef(StringTable.GetString(115039), StringTable.GetString(115008)),
            New ColumnDef(StringTable.GetString(115066), StringTable.GetString(115055)),
            New ColumnDef(StringTable.GetString(11118), StringTable.GetString(115047), 0, 4),
            New ColumnDef(StringTable.GetString(114961), StringTable.GetString(115002)),
            New ColumnDef(StringTable.GetString(114996), StringTable.GetString(115161)),
            New ColumnDef(StringTable.GetString(115146), StringTable.GetString(115199)),
            New ColumnDef(StringTable.GetString(985), StringTable.GetString(963)),
            New ColumnDef(StringTable.GetString(1023), StringTable.GetString(993)),
            New ColumnDef(StringTable.GetString(915), StringTable.GetString(901)),
            New ColumnDef(StringTable.GetString(948), StringTable.GetString(1118)),
            New ColumnDef(StringTable.GetString(1099), StringTable.GetString(1149)),
            New ColumnDef(StringTable.GetString(115176), StringTable.GetString(115090)),
            New ColumnDef(StringTable.GetString(1128), StringTable.GetString(1042)),
            New ColumnDef(StringTable.GetString(1039), StringTable.GetString(1073)),
            New ColumnDef(StringTable.GetString(1056), StringTable.GetString(115074)),
            New ColumnDef(StringTable.GetString(1274), StringTable.GetString(1260)),
            New ColumnDef(StringTable.GetString(1182), StringTable.GetString(1152)),
            New ColumnDef(StringTable.GetString(115122), StringTable.GetString(115108)),
            New ColumnDef(StringTable.GetString(115282), StringTable.GetString(115268), 0, 2)}

    ''' <summary>
    ''' This table has seventeen rows. Nine of them set Size 2 and Kind 6, and these are the only
    ''' rows in any table with a nonzero Size. The first row sets 0 and 2 explicitly, and the
    ''' remaining rows take the two-argument defaults.
    ''' </summary>
    Public ColumnDefsD() As ColumnDef = {
            New ColumnDef(StringTable.GetString(115315), StringTable.GetString(115227), 0, 2),
            New ColumnDef(StringTable.GetString(115218), StringTable.GetString(115258)),
            New ColumnDef(StringTable.GetString(115240), StringTable.GetString(115408)),
            New ColumnDef(StringTable.GetString(115398), StringTable.GetString(115438)),
            New ColumnDef(StringTable.GetString(115357), StringTable.GetString(115333)),
            New ColumnDef(StringTable.GetString(1410), StringTable.GetString(115368), 2, 6),
            New ColumnDef(StringTable.GetString(1450), StringTable.GetString(115365), 2, 6),
            New ColumnDef(StringTable.GetString(1618), StringTable.GetString(115541), 2, 6),
            New ColumnDef(StringTable.GetString(1658), StringTable.GetString(115577), 2, 6),
            New ColumnDef(StringTable.GetString(1634), StringTable.GetString(115565), 2, 6),
            New ColumnDef(StringTable.GetString(1547), StringTable.GetString(115487), 2, 6),
            New ColumnDef(StringTable.GetString(1584), StringTable.GetString(115468), 2, 6),
            New ColumnDef(StringTable.GetString(1753), StringTable.GetString(115505), 2, 6),
            New ColumnDef(StringTable.GetString(115674), StringTable.GetString(115651)),
            New ColumnDef(StringTable.GetString(115690), StringTable.GetString(115603), 2, 6),
            New ColumnDef(StringTable.GetString(115599), StringTable.GetString(115636)),
            New ColumnDef(StringTable.GetString(115802), StringTable.GetString(115779))}

    ''' <summary>
    ''' This table has fourteen rows, all built with the two-argument form, so every row has Size 0,
    ''' Kind 2 and an empty Hint.
    ''' </summary>
    Public ColumnDefsE() As ColumnDef = {
            New ColumnDef(StringTable.GetString(115830), StringTable.GetString(115743)),
            New ColumnDef(StringTable.GetString(115725), StringTable.GetString(115754)),
            New ColumnDef(StringTable.GetString(115935), StringTable.GetString(115908)),
            New ColumnDef(StringTable.GetString(115947), StringTable.GetString(115856)),
            New ColumnDef(StringTable.GetString(115898), StringTable.GetString(115875)),
            New ColumnDef(StringTable.GetString(116041), StringTable.GetString(116086)),
            New ColumnDef(StringTable.GetString(115993), StringTable.GetString(115974)),
            New ColumnDef(StringTable.GetString(116002), StringTable.GetString(116171)),
            New ColumnDef(StringTable.GetString(116202), StringTable.GetString(116112)),
            New ColumnDef(StringTable.GetString(116144), StringTable.GetString(116318)),
            New ColumnDef(StringTable.GetString(116291), StringTable.GetString(116329)),
            New ColumnDef(StringTable.GetString(116242), StringTable.GetString(116280)),
            New ColumnDef(StringTable.GetString(116268), StringTable.GetString(116426)),
            New ColumnDef(StringTable.GetString(116478), StringTable.GetString(116452))}

    ''' <summary>
    ''' This table has seven rows, all built with the two-argument defaults of Size 0, Kind 2 and an
    ''' empty Hint.
    ''' </summary>
    Public ColumnDefsF() As ColumnDef = {
            New ColumnDef(StringTable.GetString(116372), StringTable.GetString(2630)),
            New ColumnDef(StringTable.GetString(116413), StringTable.GetString(116570)),
            New ColumnDef(StringTable.GetString(116557), StringTable.GetString(116586)),
            New ColumnDef(StringTable.GetString(116508), StringTable.GetString(116485)),
            New ColumnDef(StringTable.GetString(116518), StringTable.GetString(116687)),
            New ColumnDef(StringTable.GetString(2601), StringTable.GetString(116715)),
            New ColumnDef(StringTable.GetString(2657), StringTable.GetString(116628))}

    ''' <summary>
    ''' This table has three rows, all built with the two-argument defaults. Being the last
    ''' initializer in the module, it is filled after every other table. None of the tables refer to
    ''' each other, so their order only decides which StringTable call would fail first.
    ''' </summary>
    Public ColumnDefsG() As ColumnDef = {
            New ColumnDef(StringTable.GetString(116671), StringTable.GetString(116644)),
            New ColumnDef(StringTable.GetString(129102), StringTable.GetString(129143)),
            New ColumnDef(StringTable.GetString(129054), StringTable.GetString(129031))}

End Module
