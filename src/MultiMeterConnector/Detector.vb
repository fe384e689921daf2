' Holds what is known about a connected detector: its type, serial, firmware and USB driver
' versions, checksums, calibration data, capabilities and kV coefficient sets. Nearly all setters
' are Friend, so code outside the assembly can read these values but not change them. The
' coefficient set list is filled inside the assembly and exposed read-only.
' ClearExternalCoefficientSets removes the user-defined sets, which include the merged
' calibrations produced by CorrectionsToCalibrationsMerger, and leaves the rest in place.
Imports System.Collections.ObjectModel

Public Class Detector

#Region " Nested Types "
    'WARNING!!!
    'Numbers shall not be changed because they are stored in database
    'and used in Access which interpretes them as Integer.
    'So values >32767 are converted to <0.
    'See CDetector.cs: UInt16 DetID
    'There if the above is not taken into account a run-time error
    'occures: Value was either too large or too small for an UInt16.
    Public Enum DetectorTypes As Integer
        Other = 0
        MultiMeter = 1
        DoseMeter = 2
        kVMeter = 3
        MammoMeter = 4
        RadMammoMeter = 5
    End Enum
#End Region

#Region " Fields "
    Private _FirmwareMajorVersion As Integer
    Private _FirmwareMinorVersion As Integer
    Private _FirmwareCRC As UInt16
    Private _BootloaderCRC As UInt16
    Private _UsbDriverVersion As String
    Private _UsbDllVersion As String
    Private _Name As String
    Private _Type As DetectorTypes
    Private _Serial As String
    Private _ConfigID As Integer
    Private _CalibrationCRC As UInt16
    Private _CalibrationDate As DateTime
    Private _radFluAbility As Boolean
    Private _mammoAbility As Boolean
    ''' <summary>
    ''' Initialized here, so kVCoefficientSets never finds the list Nothing unless assembly code
    ''' reassigns the field.
    ''' </summary>
    Friend _kVCoefficentSets As List(Of kVCoefficientSet) = New List(Of kVCoefficientSet)()
#End Region

#Region " Properties "
    Public Property BootloaderCRC() As UInt16
        Get
            Return _BootloaderCRC
        End Get
        Friend Set(ByVal value As UInt16)
            _BootloaderCRC = value
        End Set
    End Property
    Public Property FirmwareCRC() As UInt16
        Get
            Return _FirmwareCRC
        End Get
        Friend Set(ByVal value As UInt16)
            _FirmwareCRC = value
        End Set
    End Property
    Public Property FirmwareMajorVersion() As Integer
        Get
            Return _FirmwareMajorVersion
        End Get
        Set(ByVal value As Integer)
            _FirmwareMajorVersion = value
        End Set
    End Property
    Public Property FirmwareMinorVersion() As Integer
        Get
            Return _FirmwareMinorVersion
        End Get
        Friend Set(ByVal value As Integer)
            _FirmwareMinorVersion = value
        End Set
    End Property
    Public Property UsbDllVersion() As String
        Get
            Return _UsbDllVersion
        End Get
        Friend Set(ByVal value As String)
            _UsbDllVersion = value
        End Set
    End Property
    Public Property UsbDriverVersion() As String
        Get
            Return _UsbDriverVersion
        End Get
        Friend Set(ByVal value As String)
            _UsbDriverVersion = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Friend Set(ByVal value As String)
            _Name = value
        End Set
    End Property
    Public Property [Type]() As DetectorTypes
        Get
            Return _Type
        End Get
        Friend Set(ByVal value As DetectorTypes)
            _Type = value
        End Set
    End Property
    Public Property Serial() As String
        Get
            Return _Serial
        End Get
        Friend Set(ByVal value As String)
            _Serial = value
        End Set
    End Property
    Public Property ConfigID() As Integer
        Get
            Return _ConfigID
        End Get
        Friend Set(ByVal value As Integer)
            _ConfigID = value
        End Set
    End Property
    Public Property CalibrationCRC() As UInt16
        Get
            Return _CalibrationCRC
        End Get
        Friend Set(ByVal value As UInt16)
            _CalibrationCRC = value
        End Set
    End Property
    Public Property CalibrationDate() As DateTime
        Get
            Return _CalibrationDate
        End Get
        Friend Set(ByVal value As DateTime)
            _CalibrationDate = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a new read-only wrapper on each call; it reflects later changes to the underlying
    ''' list but cannot be used to change it.
    ''' </summary>
    Public ReadOnly Property kVCoefficientSets As ReadOnlyCollection(Of kVCoefficientSet)
        Get
            Return _kVCoefficentSets.AsReadOnly()
        End Get
    End Property
    Public Property RadFluAbility() As Boolean
        Get
            Return _radFluAbility
        End Get
        Friend Set(ByVal value As Boolean)
            _radFluAbility = value
        End Set
    End Property
    Public Property MammoAbility() As Boolean
        Get
            Return _mammoAbility
        End Get
        Friend Set(ByVal value As Boolean)
            _mammoAbility = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Removes only sets whose DefinitionSource is Userdefined, leaving flash-defined and other
    ''' sets in place; an empty list or one without user-defined sets is left unchanged.
    ''' </summary>
    Friend Sub ClearExternalCoefficientSets()
        Dim toBeRemovedItems As New List(Of kVCoefficientSet)()

        ' Matches are collected first because removing items from a List while a For Each runs
        ' over it throws InvalidOperationException.
        For Each kVCoefficientSet As kVCoefficientSet In _kVCoefficentSets
            If kVCoefficientSet.DefinitionSource = kVCoefficientSet.DefinitionSources.Userdefined Then
                toBeRemovedItems.Add(kVCoefficientSet)
            End If
        Next

        For Each itemToRemove As kVCoefficientSet In toBeRemovedItems
            _kVCoefficentSets.Remove(itemToRemove)
        Next
    End Sub

End Class
