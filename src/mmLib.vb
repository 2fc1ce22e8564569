' The data exchange with the PLC: one binary record of each image in a file of its own, in the
' data folder that Apply hands in.
Module mmLib

    Public Const csPlcFile As String = "plc.dat"
    Public Const csSimFile As String = "sim.dat"

    Private smFolder As String

    Public Sub init(ByVal sFolder As String)
        smFolder = sFolder
    End Sub

    Public Sub GetPlc(ByRef uPlc As oMdDic.utPlc)
        GetRec(csPlcFile, uPlc)
    End Sub

    Public Sub GetSim(ByRef uSim As oMdDic.utSim)
        If uSim.bShrPho Is Nothing Then ReDim uSim.bShrPho(4)
        GetRec(csSimFile, uSim)
    End Sub

    Public Sub SetSim(ByVal uSim As oMdDic.utSim)
        PutRec(csSimFile, uSim)
    End Sub

    ' Before the image's file holds a whole record, the record is left as it is.
    Public Sub GetRec(ByVal sFile As String, ByRef uRec As ValueType)
        Dim iFile As Integer
        sFile = System.IO.Path.Combine(smFolder, sFile)
        If Not System.IO.File.Exists(sFile) Then Exit Sub
        If FileLen(sFile) < Len(uRec) Then Exit Sub
        iFile = FreeFile()
        FileOpen(iFile, sFile, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        Try
            FileGet(iFile, uRec, 1)
        Finally
            FileClose(iFile)
        End Try
    End Sub

    Public Sub PutRec(ByVal sFile As String, ByVal uRec As ValueType)
        Dim iFile As Integer
        iFile = FreeFile()
        FileOpen(iFile, System.IO.Path.Combine(smFolder, sFile), OpenMode.Binary, OpenAccess.Write, OpenShare.Shared)
        Try
            FilePut(iFile, uRec, 1)
        Finally
            FileClose(iFile)
        End Try
    End Sub

End Module
