' Turns licence-side kV calibration data, inherited from Licensing.kVData.KVSync, into the
' KVParameters type and then into a kVCoefficientSet. The public constructor copies every field
' from an existing base instance, and the private parameterless one stops instances being made
' without a source. ToKVParameters first copies the scalar settings from SimpleParameters. It then
' copies each coefficient matrix into a Double array sized for that coefficient type.
' ToKVCoefficientSet depends on ToKVParameters and hands its result to the MultiMeterConnector
' converter.
Imports CyriVan
Imports MultiMeterConnector
Imports Licensing.kVData


Namespace kVLicenseData

    Public Class KVSync
        Inherits Licensing.kVData.KVSync

        '--- converter between SimpleParametersClass and RDF KVParameters
        Public Function ToKVParameters() As KVParameters
            Dim simple As SimpleParametersClass

            Dim returnClass As KVParameters

            ' Starts from the standard set, so any property not assigned below keeps its standard
            ' value.
            returnClass = KVParameters.CreateStandardSet()

            simple = Me.SimpleParameters

            ' first fill from SimplePArameters
            returnClass.AnodeID = CInt(Anode)
            returnClass.FilterID = CInt(Filter)
            returnClass.TubeID = TubeID
            returnClass.Name = CoefficientName
            ' Both Anode and Filter must be non-zero to select mammography. For example, Anode 0
            ' and Filter 3 give RadFlu with the standard PPV method.
            If Anode <> 0 And Filter <> 0 Then
                returnClass.ModalityType = KVParameters.Modalities.Mammo
                ' force HvlQualit method
                returnClass.PPVMethod = KVParameters.PPVMethods.PPVMammo
            Else
                returnClass.ModalityType = KVParameters.Modalities.RadFlu
                returnClass.PPVMethod = KVParameters.PPVMethods.PPVStandard
            End If

            returnClass.Description = simple.Comment

            returnClass.itermax = simple.itermax
            returnClass.thV = simple.thV
            returnClass.thxf = simple.thxf

            returnClass.xfs = simple.xfs
            returnClass.xfr = simple.xfr
            returnClass.xmax = simple.xmax
            returnClass.xmin = simple.xmin

            returnClass.Vstart = simple.Vstart
            returnClass.Vmin = simple.Vmin
            returnClass.Vmax = simple.Vmax

            returnClass.Vsw = simple.Vsw
            returnClass.V1sw = simple.V1sw
            returnClass.xsw = simple.xsw

            returnClass.kVPolynomFactorA = simple.kVPolynomFactorA
            returnClass.kVPolynomFactorB = simple.kVPolynomFactorB
            returnClass.kVPolynomFactorC = simple.kVPolynomFactorC

            returnClass.HvlCorrectionCoefficientA = simple.HvlCorrectionFactorA
            returnClass.HvlCorrectionCoefficientB = simple.HvlCorrectionFactorB
            returnClass.HvlCorrectionCoefficientC = simple.HvlCorrectionFactorC

            returnClass.DoseCorrectionFactor = simple.DoseCorrectionFactor
            ' CType only casts the integer, so a level outside the enum's defined members passes
            ' through unchecked.
            returnClass.DoseCorrectionLevel = CType(simple.DoseCorrectionLevel, KVParameters.DoseCorrectionLevels)
            returnClass.TriggerLevel = CType(simple.TriggerLevel, KVParameters.TriggerLevels)

            Dim X As Double(,)

            ' Bounds (7, 7) make an 8x8 array. The loops fill rows 0-6 and columns 0-5, so row 7
            ' and columns 6-7 stay 0.
            X = New Double(7, 7) {}
            For ROW As Integer = 0 To 6

                For COL As Integer = 0 To 5
                    X(ROW, COL) = Me.A1.Value(ROW, COL)
                Next

            Next

            ' fill coeffs part 1
            returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.A1) = X

            For ROW As Integer = 0 To 6

                For COL As Integer = 0 To 5
                    X(ROW, COL) = Me.A2.Value(ROW, COL)
                Next

            Next
            returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.A2) = X

            ' Reuses the array already in the standard set for B1, so it keeps that set's shape.
            ' The loops then need it to be at least 5 rows by 7 columns.
            X = returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.B1)
            For ROW As Integer = 0 To 4

                For COL As Integer = 0 To 6
                    X(ROW, COL) = Me.B1.Value(ROW, COL)
                Next

            Next
            returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.B1) = X

            For ROW As Integer = 0 To 4

                For COL As Integer = 0 To 6
                    X(ROW, COL) = Me.B2.Value(ROW, COL)
                Next

            Next
            returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.B2) = X

            ' ReDim without Preserve makes a fresh 1x7 array. The inner loop runs once, so E's
            ' seven values go into row 0. For example, E.Value(3) lands in X(0, 3).
            ReDim X(0, 6)
            For ROW As Integer = 0 To 6

                For COL As Integer = 0 To 0
                    X(COL, ROW) = Me.E.Value(ROW)
                Next

            Next
            returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.E) = X

            '' fill coeffs part 2
            X = New Double(7, 6) {}

            For ROW As Integer = 0 To 6

                For COL As Integer = 0 To 5
                    X(ROW, COL) = Me.A3.Value(ROW, COL)
                Next

            Next
            returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.A3) = X

            ' AD and DD are 4x4, and every element is filled.
            X = New Double(3, 3) {}
            For ROW As Integer = 0 To 3

                For COL As Integer = 0 To 3
                    X(ROW, COL) = Me.AD.Value(ROW, COL)
                Next

            Next
            returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.AD) = X

            For ROW As Integer = 0 To 3

                For COL As Integer = 0 To 3
                    X(ROW, COL) = Me.DD.Value(ROW, COL)
                Next

            Next
            returnClass.Coefficient(CyriVan.KVParameters.CoeffTypes.DD) = X

            Return returnClass
        End Function

        Public Function ToKVCoefficientSet() As kVCoefficientSet
            Dim returnClass As kVCoefficientSet

            ' Builds the full parameter set first, then lets the connector's converter produce the
            ' coefficient set from it.
            returnClass = MultiMeterConnector.kVCoefficientsConverter.Convert(Me.ToKVParameters)


            Return returnClass
        End Function


        ''' <summary>
        ''' Copies the fields of the given base instance by assignment, so matrix objects and
        ''' SimpleParameters are shared with it rather than duplicated.
        ''' </summary>
        Sub New(ByVal kVsync As Licensing.kVData.KVSync)

            With kVsync
                Me.A1 = .A1
                Me.A2 = .A2
                Me.A3 = .A3
                Me.AD = .AD

                Me.Anode = .Anode
                Me.B1 = .B1
                Me.B2 = .B2
                Me.DD = .DD
                Me.E = .E
                Me.Filter = .Filter
                Me.SimpleParameters = .SimpleParameters
                Me.CoefficientName = .CoefficientName
                Me.TubeID = .TubeID
            End With

        End Sub

        ''' <summary>
        ''' Private, so a KVSync here can only be built from an existing Licensing.kVData.KVSync.
        ''' </summary>
        Private Sub New()

        End Sub

    End Class


End Namespace
