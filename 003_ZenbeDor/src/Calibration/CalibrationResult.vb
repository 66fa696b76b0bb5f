Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Calibration

    ''' <summary>
    ''' Holds all numeric results for one calibration preset run.
    ''' </summary>
    Public Class CalibrationResult

        ' ── Identity ─────────────────────────────────────────────────────────────
        Public Property PresetName As String
        Public Property SteelMaterial As String
        Public Property MagnetMaterial As String
        ''' <summary>
        ''' TimeStarted is kept on the object but is not written by ToCsvRow.
        ''' </summary>
        Public Property TimeStarted As DateTime
        Public Property ElapsedSeconds As Double
        ''' <summary>
        ''' Starts as Pending, and ToCsvRow writes its enum name into the Status column.
        ''' </summary>
        Public Property Status As CalibrationStatus = CalibrationStatus.Pending
        ''' <summary>
        ''' Defaults to an empty string so a run without an error writes an empty ErrorMessage
        ''' field.
        ''' </summary>
        Public Property ErrorMessage As String = ""

        ' ── B-H Solver values ────────────────────────────────────────────────────
        Public Property BH_Bg As Double
        Public Property BH_IntCoilB As Double
        Public Property BH_BL As Double
        Public Property BH_FPSat As Double
        Public Property BH_BPSat As Double
        Public Property BH_PoleSat As Double
        Public Property BH_Iterations As Integer
        ''' <summary>
        ''' ToCsvRow writes this flag as Yes or No rather than True or False.
        ''' </summary>
        Public Property BH_Converged As Boolean
        Public Property BH_Br_Used As Double
        Public Property BH_SigT As Double
        Public Property BH_SigP As Double

        ' ── FEMM values (zero until FEMM phase completes) ────────────────────────
        Public Property FEMM_Bg As Double
        Public Property FEMM_IntCoilB As Double
        Public Property FEMM_BL As Double               ' circuit-integral sum(B·L) over airgap
        ''' <summary>
        ''' Diff_BLDirect compares this value with the same BH_BL as FEMM_BL does, so the two FEMM
        ''' methods can each be checked against one solver value.
        ''' </summary>
        Public Property FEMM_BLDirect As Double          ' direct BlkInt of BLoop over airgap labels
        Public Property FEMM_FPSat As Double
        Public Property FEMM_BPSat As Double
        Public Property FEMM_PoleSat As Double
        Public Property FEMM_FPPeakB As Double
        Public Property FEMM_BPPeakB As Double
        Public Property FEMM_PolePeakB As Double

        ' ── Computed difference properties (B-H - FEMM) / |FEMM| * 100 ───────────
        Public ReadOnly Property Diff_Bg As Double
            Get
                Return ComputeDiff(BH_Bg, FEMM_Bg)
            End Get
        End Property
        Public ReadOnly Property Diff_IntCoilB As Double
            Get
                Return ComputeDiff(BH_IntCoilB, FEMM_IntCoilB)
            End Get
        End Property
        Public ReadOnly Property Diff_BL As Double
            Get
                Return ComputeDiff(BH_BL, FEMM_BL)
            End Get
        End Property
        Public ReadOnly Property Diff_BLDirect As Double
            Get
                Return ComputeDiff(BH_BL, FEMM_BLDirect)
            End Get
        End Property
        Public ReadOnly Property Diff_FPSat As Double
            Get
                Return ComputeDiff(BH_FPSat, FEMM_FPSat)
            End Get
        End Property
        Public ReadOnly Property Diff_BPSat As Double
            Get
                Return ComputeDiff(BH_BPSat, FEMM_BPSat)
            End Get
        End Property
        Public ReadOnly Property Diff_PoleSat As Double
            Get
                Return ComputeDiff(BH_PoleSat, FEMM_PoleSat)
            End Get
        End Property

        ''' <summary>
        ''' Returns a signed percentage of B-H relative to the size of the FEMM value. For example,
        ''' BH 1.10 and FEMM 1.00 give 10. BH -0.9 and FEMM -1.0 give (0.1)/1.0*100 = 10. Dividing
        ''' by the absolute value keeps the sign meaning "B-H minus FEMM" even when FEMM is
        ''' negative.
        ''' </summary>
        Private Shared Function ComputeDiff(bhVal As Double, femmVal As Double) As Double
            ' A zero FEMM value, including one never filled in, returns 0 instead of dividing.
            ' Dividing by zero would give Infinity or NaN for Double.
            If femmVal = 0.0# Then Return 0.0#
            Return (bhVal - femmVal) / Math.Abs(femmVal) * 100.0#
        End Function

        ' ── CSV helpers ──────────────────────────────────────────────────────────

        Public Shared Function CsvHeader() As String
            ' The column order and count (34) must match ToCsvRow field for field. Inserting or
            ' moving a column in only one of the two methods shifts every later value under the
            ' wrong heading.
            Return String.Join(",", {
                "Preset", "Steel", "Magnet",
                "Status", "Elapsed_s",
                "BH_Bg_G", "FEMM_Bg_G", "Diff_Bg_pct",
                "BH_IntCoilB_T", "FEMM_IntCoilB_T", "Diff_IntCoilB_pct",
                "BH_BL_Tm", "FEMM_BL_Tm", "Diff_BL_pct",
                "FEMM_BLDirect_Tm", "Diff_BLDirect_pct",
                "BH_FPSat_pct", "FEMM_FPSat_pct", "Diff_FPSat_pct",
                "BH_BPSat_pct", "FEMM_BPSat_pct", "Diff_BPSat_pct",
                "BH_PoleSat_pct", "FEMM_PoleSat_pct", "Diff_PoleSat_pct",
                "FEMM_FPPeakB_T", "FEMM_BPPeakB_T", "FEMM_PolePeakB_T",
                "BH_Iter", "BH_Converged", "BH_Br_Used_T", "BH_SigT", "BH_SigP",
                "ErrorMessage"
            })
        End Function

        ''' <summary>
        ''' Produces one line with no trailing newline. The caller writes it under CsvHeader.
        ''' </summary>
        Public Function ToCsvRow() As String
            ' Each numeric column uses a fixed number of decimals. Gap B in gauss uses F1, tesla
            ' and tesla-metre values use F4, peak B uses F3, and percentages and seconds use F2.
            ' For example, 3.14159 with F2 becomes 3.14. Only the three name fields and
            ' ErrorMessage go through CsvEscape.
            Dim ic As CultureInfo = CultureInfo.InvariantCulture
            Return String.Join(",", {
                CsvEscape(PresetName), CsvEscape(SteelMaterial), CsvEscape(MagnetMaterial),
                Status.ToString(), ElapsedSeconds.ToString("F2", ic),
                BH_Bg.ToString("F1", ic), FEMM_Bg.ToString("F1", ic), Diff_Bg.ToString("F2", ic),
                BH_IntCoilB.ToString("F4", ic), FEMM_IntCoilB.ToString("F4", ic), Diff_IntCoilB.ToString("F2", ic),
                BH_BL.ToString("F4", ic), FEMM_BL.ToString("F4", ic), Diff_BL.ToString("F2", ic),
                FEMM_BLDirect.ToString("F4", ic), Diff_BLDirect.ToString("F2", ic),
                BH_FPSat.ToString("F2", ic), FEMM_FPSat.ToString("F2", ic), Diff_FPSat.ToString("F2", ic),
                BH_BPSat.ToString("F2", ic), FEMM_BPSat.ToString("F2", ic), Diff_BPSat.ToString("F2", ic),
                BH_PoleSat.ToString("F2", ic), FEMM_PoleSat.ToString("F2", ic), Diff_PoleSat.ToString("F2", ic),
                FEMM_FPPeakB.ToString("F3", ic), FEMM_BPPeakB.ToString("F3", ic), FEMM_PolePeakB.ToString("F3", ic),
                BH_Iterations.ToString(ic), If(BH_Converged, "Yes", "No"),
                BH_Br_Used.ToString("F4", ic), BH_SigT.ToString("F4", ic), BH_SigP.ToString("F4", ic),
                CsvEscape(ErrorMessage)
            })
        End Function

        ''' <summary>
        ''' Null or empty input becomes an empty field.
        ''' </summary>
        Private Shared Function CsvEscape(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' Quoting is needed only when the text holds a delimiter, a quote or a line break.
            ' Otherwise the text is returned unchanged.
            If s.Contains(",") OrElse s.Contains("""") OrElse s.Contains(vbCr) OrElse s.Contains(vbLf) Then
                ' Wraps the field in quotes and doubles each inner quote. For example, a,b becomes
                ' "a,b" and say "x" becomes "say ""x""", so a CSV reader sees a single field.
                Return """" & s.Replace("""", """""") & """"
            End If
            Return s
        End Function

    End Class

End Namespace
