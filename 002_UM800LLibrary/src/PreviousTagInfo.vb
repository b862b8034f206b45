''' <summary>
''' tag info that stands for the previous tag
''' </summary>
''' <remarks></remarks>
<DebuggerNonUserCode(), _
 DebuggerDisplay("EPC: {EPCHex}, TID: {TIDHex}")> _
 Public Class PreviousTagInfo : Inherits TagInfo

    ''' <summary>
    ''' reset UM850 previous tag
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Holds no EPC or TID; it acts as a marker told apart only by its type.
        MyBase.New(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' type check
    ''' </summary>
    ''' <param name="oTagInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsPreviousTag(ByVal oTagInfo As TagInfo) As Boolean
        Dim bReturns As Boolean = False
        If (TypeOf oTagInfo Is PreviousTagInfo) Then
            bReturns = True
        End If
        Return bReturns
    End Function

    ''' <summary>
    ''' Nothing is not a PreviousTagInfo, so this returns True for Nothing and IsPreviousTag returns
    ''' False.
    ''' </summary>
    Public Shared Function IsNotPreviousTag(ByVal oTagInfo As TagInfo) As Boolean
        Dim bReturns As Boolean = True
        If (TypeOf oTagInfo Is PreviousTagInfo) Then
            bReturns = False
        End If
        Return bReturns
    End Function

    Public Overloads Shared Function Parse(ByVal szXEPC As String) As TagInfo

        Dim oReturns As TagInfo
        oReturns = Nothing
        If (Not szXEPC Is Nothing) Then
            ' String.Compare is case-sensitive and culture-sensitive; only an exact match with
            ' UM800L.PREVIOUS_EPC yields the marker, and any other text goes to TagInfo.Parse.
            If (0 = String.Compare(UM800L.PREVIOUS_EPC, szXEPC)) Then
                oReturns = New PreviousTagInfo()
            Else
                oReturns = TagInfo.Parse(szXEPC)
            End If
        End If
        Return oReturns

    End Function
    Public Overloads Shared Function Parse(ByVal szXEPC As String, ByVal szTID As String) As TagInfo

        Dim oReturns As TagInfo
        oReturns = Nothing
        ' Returns Nothing only when both strings are Nothing.
        If (Not szXEPC Is Nothing) OrElse (Not szTID Is Nothing) Then
            Dim bEPCs() As Byte, bTIDs() As Byte
            bEPCs = Nothing : bTIDs = Nothing
            If (Not szXEPC Is Nothing) Then
                If (0 = String.Compare(szXEPC, UM800L.PREVIOUS_EPC)) Then
                    oReturns = New PreviousTagInfo()
                Else
                    bEPCs = modByte.HexToBytes(szXEPC)
                End If
            End If
            ' When the EPC is the marker, the TID text is not parsed at all.
            If (oReturns Is Nothing) Then
                If (Not szTID Is Nothing) Then bTIDs = modByte.HexToBytes(szTID)
                oReturns = PreviousTagInfo.Parse(bEPCs, bTIDs)
            End If
        End If
        Return oReturns

    End Function
    Public Overloads Shared Function Parse(ByVal bXEPCs() As Byte, ByVal bTIDs() As Byte) As TagInfo

        Dim iEPCsLength As Integer
        Dim iLength As Integer

        iLength = 0
        If (Not bTIDs Is Nothing) Then iLength = bTIDs.Length

        iEPCsLength = 0
        If (Not bXEPCs Is Nothing) Then
            iEPCsLength = bXEPCs.Length
            Dim iPCEPCLength As Integer = Gen2.GetPCEPCByteLength(bXEPCs(0))
            ' The first byte gives the PC+EPC length. When a TID is also given, bytes past that
            ' length are dropped; otherwise they are moved into a new TID array. Example: a PC+EPC
            ' length of 14 and 20 bytes give a 6-byte TID from bytes 14 to 19, and the EPC is
            ' trimmed to 14.
            If (0 < iLength) Then
                If (iPCEPCLength < iEPCsLength) Then
                    ReDim Preserve bXEPCs(iPCEPCLength - 1) : iEPCsLength = iPCEPCLength
                End If
            Else
                If (iPCEPCLength < iEPCsLength) Then
                    iLength = iEPCsLength - iPCEPCLength
                    ReDim bTIDs(iLength - 1)
                    Array.Copy(bXEPCs, iPCEPCLength, bTIDs, 0, iLength)
                    ReDim Preserve bXEPCs(iPCEPCLength - 1) : iEPCsLength = iPCEPCLength
                End If
            End If
        End If

        ' Always a plain TagInfo, never the marker; ReDim Preserve built new arrays bound to the
        ' ByVal parameters, so the caller's arrays are unchanged.
        Return New TagInfo(bXEPCs, bTIDs)

    End Function

End Class
