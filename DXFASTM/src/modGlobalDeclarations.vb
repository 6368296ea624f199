Module modGlobalDeclarations
    ' Constants
    Public Const RAD2DEG As Double = 57.29577951
    ''' <summary>
    ''' π/180 cut to nine decimals: 90 * DEG2RAD gives 1.57079628, about 5E-8 below π/2.
    ''' </summary>
    Public Const DEG2RAD As Double = 0.017453292

    'If it is applied inversely, it gives us the width of one character, meanwhile, if it is applied directly, it gives us the height of one character, considering 12 chars per inch
    Public Const FONT_W_H_RATIO As Double = 0.6

    Public Const INCH2MM As Double = 25.4
    ''' <summary>
    ''' Reciprocal of INCH2MM, truncated: 254 mm * MM2INCH gives 9.99999981 inches, so converting
    ''' back and forth drifts slightly.
    ''' </summary>
    Public Const MM2INCH As Double = 0.039370078

    Public Const MAX_POSITIVE_RULE_NUMBER As Double = 100000

    Public Const GLOBAL_TOLERANCE As Double = 0.2

    ''' <summary>
    ''' Both values fit under the Single maximum of about 3.4E+38, so they can be stored in Single
    ''' fields without overflow.
    ''' </summary>
    Public Const MAX_POSITIVE_SINGLE As Double = 3.0E+38
    Public Const SINGLE_NOT_ASSIGNED As Double = 3.0E+28

    ''' <summary>
    ''' Declared without As, so it is an Object and calls on it are late bound. The fixed culture
    ''' makes "12.5" parse the same whatever the machine's regional settings.
    ''' </summary>
    Public g_ci = New System.Globalization.CultureInfo("en-US")
    Public g_NumberDecimalSeparator As String = String.Empty

    ''' <summary>
    ''' Defaults to Export, the enum's 0 value, until it is assigned.
    ''' </summary>
    Public g_Action As DXF_Action
    Public Enum DXF_Action As Integer
        [Export]
        [Import]
    End Enum

    Public g_StartID As Int32 = -1

    ''' <summary>
    ''' Zero until assigned, so any length scaled by it before then becomes 0.
    ''' </summary>
    Public g_unitsConv As Single

    Public g_DestinationFolder As String = String.Empty

    ''' <summary>
    ''' Values are layer numbers, not a sequence: 16 to 18 and 20 to 79 have no member, and casting
    ''' such a number gives an unnamed value, so a Select Case over layers needs a Case Else.
    ''' </summary>
    Public Enum DXF_Layers As Int32
        piece_boundary = 1
        turn_points = 2
        curve_points = 3
        V_notch_I_notch = 4
        grade_reference_lines = 5
        mirror_line = 6
        grain_line = 7
        internal_lines = 8
        stripe_reference_lines = 9
        plaid_reference_lines = 10
        internal_cutouts = 11
        reserved = 12
        drill_holes = 13
        sew_lines = 14
        annotation_text = 15
        annotation_text_ = 19
        T_notch = 80
        castle_notch = 81
        check_notch = 82
        U_notch = 83
        piece_boundary_quality_validation_curves = 84
        internal_lines_quality_validation_curves = 85
        internal_cutouts_quality_validation_curves = 86
        sew_lines_quality_validation_curves = 87
    End Enum

#Region "Structures"
    ''' <summary>
    ''' Header fields are kept as text; NumberOfSizes is not tied to SizeList, which stays Nothing
    ''' until it is dimensioned.
    ''' </summary>
    Public Structure RuleTableHeader
        Dim StandardVersion As String
        Dim Author As String
        Dim CreationDate As String
        Dim CreationTime As String
        Dim Units As String
        Dim GradeRuleTable As String
        Dim SampleSize As String
        Dim NumberOfSizes As Int32
        Dim SizeList() As String
    End Structure

    'System.Text 
    Public Structure StyleSystemText
        Dim StyleName As String
        Dim CreationDate As String
        Dim CreationTime As String
        Dim Author As String
        Dim SampleSize As String
        Dim GradeRuleTable As String
        Dim Units As String
        Dim StandardVersion As String
        Dim CurveTolerance As String
        Dim SizeList() As String
    End Structure
#End Region

#Region "PZO Structures"
    ' Punto
    Public Structure PZO_Point
        Dim x As Single
        Dim y As Single
    End Structure

    ' Linea
    Public Structure PZO_Line
        Dim p1, p2 As PZO_Point
        Dim n1, n2 As Int32
    End Structure

    ' Grading Line
    Public Structure PZO_GradingLine
        Dim p1, p2 As PZO_Point
    End Structure

    ' Nodi
    Public Structure PZO_Nodes
        ''' <summary>
        ''' The count and the array are separate fields and nothing here keeps them equal; the array
        ''' is Nothing until ReDim. The same holds for the markers, notches, text blocks and rules
        ''' below.
        ''' </summary>
        Dim numero_nodi As Int32
        ''' <summary>
        ''' Arrays are reference types, so copying this structure shares the array rather than
        ''' duplicating it.
        ''' </summary>
        Dim attributi_nodi() As PZO_AttributiNodo
    End Structure

    ' Attributi Nodo
    Public Structure PZO_AttributiNodo
        Dim bitmask_taglie As Int32
        Dim tipo As Byte
        Dim p As PZO_Point
        Dim regola As Int32
        Dim rotaz As Single
        Dim allineam As Byte
    End Structure

    ' Markers
    Public Structure PZO_Markers
        Dim numero_punti As Int32
        Dim attributi_punti() As PZO_AttributiPunto
    End Structure

    ' Attributi Punto
    Public Structure PZO_AttributiPunto
        Dim bitmask_taglie As Int32
        Dim tipo As Byte
        Dim attributes As Short
        Dim dimension As Short
        Dim p As PZO_Point
        Dim regola As Int32
        Dim rotaz As Single
        Dim allineam As Byte
    End Structure

    ' Notches
    Public Structure PZO_Notches
        Dim numero_tacche As Int32
        Dim attributi_tacche() As PZO_AttributiTacca
    End Structure

    ' Attributi Tacca
    Public Structure PZO_AttributiTacca
        Dim bitmask_taglie As Int32
        Dim tipo As Byte
        Dim ancora As Int32
        Dim H As Single
        Dim B As Single
        Dim angolo As Single
        Dim distanza As Single
        Dim regola As Int32
    End Structure

    ' Text Blocks
    Public Structure PZO_TextBlocks
        Dim numero As Int32
        Dim attributi_etichette() As PZO_AttributiEtichetta
    End Structure

    ' Attributi Etichetta
    Public Structure PZO_AttributiEtichetta
        Dim bitmask_taglie As Int32
        Dim flags As Int16
        Dim p As PZO_Point
        Dim regola As Int32
        Dim rotaz As Single
        Dim angolo As Single
        Dim allineamenti As Int16
        Dim altezza_testo As Int16
        Dim larghezza As Int16
        Dim testo As String
    End Structure

    ' Version
    Public Structure PZO_Version
        Dim major As Int16
        Dim minor As Int16
    End Structure

    ' Sizes
    Public Structure PZO_Sizes
        Dim indice_base As Int32
        Dim taglie As PZO_Sizes_
    End Structure

    ' Sizes_
    Public Structure PZO_Sizes_
        Dim numero_taglie As Int32
        Dim nomi_taglie() As String
    End Structure

    ' Rules
    Public Structure PZO_Rules
        Dim numero_regole As Int32
        Dim attributi_regole() As PZO_AttributiRegola
    End Structure

    ' Attributi Regola
    Public Structure PZO_AttributiRegola
        Dim numero As Int32
        Dim commento As String
        Dim tipo As Int32
    End Structure

    ' Attributes
    Public Structure PZO_Attributes
        Dim flags As Int32
    End Structure

    ' Related Shapes
    Public Structure PZO_RelatedShapes
        Dim numero_sagome As Int32
    End Structure

    ' Rule Table
    Public Structure PZO_RuleTable
        Dim versione As PZO_Version
        Dim nome As String
        Dim commento As String
        ''' <summary>
        ''' A class field inside a structure: copies of a PZO_RuleTable all refer to the same
        ''' clsSizes object, and it is Nothing until created.
        ''' </summary>
        Dim taglie As clsSizes
        Dim regole As PZO_Rules
    End Structure

    ' Vettori di sviluppo
    Public Structure PZO_VettoriSviluppo
        Dim sequenza(,) As PointF
    End Structure
#End Region

#Region "StorageEnums_Structures"
    Public Enum STATFlags
        STATFLAG_DEFAULT = 0
        STATFLAG_NONAME = 1
    End Enum

    ''' <summary>
    ''' Several members are 0 (STGM_READ, STGM_FAILIFTHERE, STGM_DIRECT), so testing them with And
    ''' always yields 0; they hold only when the other bits of their group are absent.
    ''' </summary>
    Public Enum STGMFlags
        ''' <summary>
        ''' Indicates that when existing data improperly specifies write-only access, the caller wants to have read-write access.
        ''' </summary>
        STGM_READ = &H0

        ''' <summary>
        ''' Indicates write access to the new object. When set, this additional flag indicates that when existing data improperly specifies read-only access, the caller wants to have read-write access.
        ''' </summary>
        STGM_WRITE = &H1

        ''' <summary>
        ''' Indicates both read and write access to the new object.
        ''' </summary>
        STGM_READWRITE = &H2

        ''' <summary>
        ''' Indicate the level of access given to an object after it is opened.  
        ''' However, these values do not control how other users access the same object; this is strictly up to each implementation determined by the lower word-word of the STGM.
        ''' </summary>
        STGM_SHARE_DENY_NONE = &H40
        ''' <summary>
        ''' The share modes form one field under mask &amp;H70: &amp;H30 equals the bits of
        ''' DENY_WRITE and EXCLUSIVE together, so compare (flags And &amp;H70) for equality instead
        ''' of testing single bits.
        ''' </summary>
        STGM_SHARE_DENY_READ = &H30
        STGM_SHARE_DENY_WRITE = &H20
        STGM_SHARE_EXCLUSIVE = &H10

        ''' <summary>
        ''' Opens an object with priority for reading and/or writing.
        ''' </summary>
        STGM_PRIORITY = &H40000

        ''' <summary>
        ''' Indicates to create the new object.
        ''' </summary>
        STGM_CREATE = &H1000

        ''' <summary>
        ''' Combined with STM_CREATE and STM_DIRECT_SWMR, it causes the CreateFile function to fail if the same file already exists. This combination is not appropriate for use with the STM_TRANSACTED flag because transactions may overwrite files.
        ''' </summary>
        STGM_FAILIFTHERE = &H0 'Also ok with 0

        ''' <summary>
        ''' Reserved for future use.
        ''' </summary>
        STGM_CONVERT = &H20000

        ''' <summary>
        ''' Indicates that any changes to the changes are written directly to the parent storage object and cannot be committed or discarded.
        ''' Ensures late-writer-wins conflict resolution.
        ''' </summary>
        STGM_DIRECT = &H0 'Ok with 0

        ''' <summary>
        ''' Indicates that changes to a storage object are staged in a transacted, step-by-step process. 
        ''' Successive calls to the IStorage::Commit method are required to finalize all changes since the last time the storage object was opened in transacted mode. 
        ''' (Not supported for compound files.)
        ''' </summary>
        STGM_TRANSACTED = &H10000

        ''' <summary>
        ''' Deprecated; no longer used. This value was used to achieve Snapshot Exclusion on the object.
        ''' </summary>
        STGM_NOSCRATCH = &H100000

        ''' <summary>
        ''' Valid only in combination with STM_TRANSACTED. This flag directs the transacted stream to prevent the creation of a snapshot copy of the original stream, thereby allowing the calling process a level of access to the object.
        ''' Not implemented.
        ''' </summary>
        STGM_NOSNAPSHOT = &H200000

        ''' <summary>
        ''' Reserved for future use.
        ''' </summary>
        STGM_SIMPLE = &H8000000

        ''' <summary>
        ''' When used with STGM_CREATE or STGM_CONVERT, this combination creates a new storage object as a temporary file that will be automatically deleted when the last reference to the storage object is released. This value is not valid in transacted mode.
        ''' </summary>
        STGM_DELETEONRELEASE = &H4000000

        ''' <summary>
        ''' Direct mode: to allow one writer and multiple reader semantics.
        ''' </summary>
        STGM_DIRECT_SWMR = &H400000
    End Enum
#End Region

End Module
