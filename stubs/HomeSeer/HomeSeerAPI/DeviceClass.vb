' Stand-in for HomeSeer's device classes (not the real library). They live in the HomeSeerAPI
' assembly because DeviceClass and IHSApplication name each other. Every member takes the HomeSeer
' object as its first argument, as the plug-in calls them; the device keeps its own data, so the
' argument may be Nothing.

Imports System.Collections.Generic
Imports HomeSeerAPI

Namespace Scheduler.Classes

    <Serializable>
    Public Class DeviceClass
        Friend ReadOnly mRef As Integer
        Friend mName As String = ""
        Friend mCode As String = ""
        Friend mInterfaceInstance As String = ""
        Friend mAddress As String = ""
        Friend mLocation As String = ""
        Friend mLocation2 As String = ""
        Friend mInterface As String = ""
        Friend mTypeString As String = ""
        Friend mRelationship As Enums.eRelationship = Enums.eRelationship.Not_Set
        Friend mMisc As Integer
        Friend mValue As Double
        Friend mString As String = ""
        Friend mLastChange As Date = Date.Now
        Friend ReadOnly mAssociated As New List(Of Integer)
        Friend ReadOnly mVSPairs As New List(Of VSVGPairs.VSPair)
        Friend ReadOnly mVGPairs As New List(Of VSVGPairs.VGPair)

        Friend Sub New(ref As Integer, name As String)
            mRef = ref
            mName = If(name, "")
        End Sub

        Public ReadOnly Property Ref(hs As IHSApplication) As Integer
            Get
                Return mRef
            End Get
        End Property

        Public Property Name(hs As IHSApplication) As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = If(value, "")
            End Set
        End Property

        Public Property Code(hs As IHSApplication) As String
            Get
                Return mCode
            End Get
            Set(value As String)
                mCode = If(value, "")
            End Set
        End Property

        Public Property InterfaceInstance(hs As IHSApplication) As String
            Get
                Return mInterfaceInstance
            End Get
            Set(value As String)
                mInterfaceInstance = If(value, "")
            End Set
        End Property

        Public Property Address(hs As IHSApplication) As String
            Get
                Return mAddress
            End Get
            Set(value As String)
                mAddress = If(value, "")
            End Set
        End Property

        Public Property Location(hs As IHSApplication) As String
            Get
                Return mLocation
            End Get
            Set(value As String)
                mLocation = If(value, "")
            End Set
        End Property

        Public Property Location2(hs As IHSApplication) As String
            Get
                Return mLocation2
            End Get
            Set(value As String)
                mLocation2 = If(value, "")
            End Set
        End Property

        ''' <summary>The name of the plug-in that owns the device ("" for none).</summary>
        Public Property [Interface](hs As IHSApplication) As String
            Get
                Return mInterface
            End Get
            Set(value As String)
                mInterface = If(value, "")
            End Set
        End Property

        Public Property Device_Type_String(hs As IHSApplication) As String
            Get
                Return mTypeString
            End Get
            Set(value As String)
                mTypeString = If(value, "")
            End Set
        End Property

        Public Property Relationship(hs As IHSApplication) As Enums.eRelationship
            Get
                Return mRelationship
            End Get
            Set(value As Enums.eRelationship)
                mRelationship = value
            End Set
        End Property

        ''' <summary>The value; it is changed through hs.SetDeviceValueByRef.</summary>
        Public ReadOnly Property devValue(hs As IHSApplication) As Double
            Get
                Return mValue
            End Get
        End Property

        ''' <summary>The string; it is changed through hs.SetDeviceString.</summary>
        Public ReadOnly Property devString(hs As IHSApplication) As String
            Get
                Return mString
            End Get
        End Property

        Public ReadOnly Property AssociatedDevices(hs As IHSApplication) As Integer()
            Get
                SyncLock mAssociated
                    Return mAssociated.ToArray()
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property AssociatedDevices_Count(hs As IHSApplication) As Integer
            Get
                SyncLock mAssociated
                    Return mAssociated.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>Adds a ref to the associated devices unless it is there already.</summary>
        Public Sub AssociatedDevice_Add(hs As IHSApplication, ref As Integer)
            SyncLock mAssociated
                If Not mAssociated.Contains(ref) Then mAssociated.Add(ref)
            End SyncLock
        End Sub

        Public Sub AssociatedDevice_Remove(hs As IHSApplication, ref As Integer)
            SyncLock mAssociated
                mAssociated.Remove(ref)
            End SyncLock
        End Sub

        Public Sub AssociatedDevice_ClearAll(hs As IHSApplication)
            SyncLock mAssociated
                mAssociated.Clear()
            End SyncLock
        End Sub

        Public Sub MISC_Set(hs As IHSApplication, flag As Enums.dvMISC)
            SyncLock mAssociated
                mMisc = mMisc Or CInt(flag)
            End SyncLock
        End Sub

        Public Sub MISC_Clear(hs As IHSApplication, flag As Enums.dvMISC)
            SyncLock mAssociated
                mMisc = mMisc And Not CInt(flag)
            End SyncLock
        End Sub

        ''' <summary>True when every bit of the flag is set.</summary>
        Public Function MISC_Check(hs As IHSApplication, flag As Enums.dvMISC) As Boolean
            Return (mMisc And CInt(flag)) = CInt(flag)
        End Function

    End Class

    ''' <summary>Walks over the devices that existed when HomeSeer made it, in ref order.</summary>
    Public Class clsDeviceEnumeration
        Private ReadOnly mDevices As List(Of DeviceClass)
        Private ReadOnly mCountNow As Func(Of Integer)
        Private mNext As Integer

        Friend Sub New(devices As List(Of DeviceClass), countNow As Func(Of Integer))
            mDevices = devices
            mCountNow = countNow
        End Sub

        Public ReadOnly Property Finished As Boolean
            Get
                Return mNext >= mDevices.Count
            End Get
        End Property

        ''' <summary>True when HomeSeer's device count differs from the count at the start.</summary>
        Public ReadOnly Property CountChanged As Boolean
            Get
                Return mCountNow() <> mDevices.Count
            End Get
        End Property

        ''' <summary>The next device, or Nothing when finished.</summary>
        Public Function GetNext() As DeviceClass
            If Finished Then Return Nothing
            mNext += 1
            Return mDevices(mNext - 1)
        End Function

    End Class

End Namespace
