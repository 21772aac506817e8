''' <summary>
''' Reads a binary grid file from the desktop and shows two interpolated values, labelled Ss and S1,
''' in a message box for a fixed latitude and longitude. The grid spans latitudes 24.6 to 50 and
''' longitudes −125 to −65 in 0.05 steps, with each cell a record of four Singles. The code reads
''' the four records around the point and interpolates linearly, first along longitude and then
''' along latitude.
''' </summary>
Public Class USGS

    Public Shared Sub ConvertToBinary()
    End Sub

    Public Shared Sub LookUpSpectralValues()
        Dim lat As Single
        Dim lon As Single
        Dim dstart As Single
        Dim dend As Single
        Dim dinc As Single
        Dim nLat As Integer
        Dim mstart As Single
        Dim mend As Single
        Dim minc As Single
        Dim nLon As Integer
        Dim c As Integer
        Dim row As Integer
        Dim col As Integer
        Dim s(3, 3) As Single
        Dim Sx1 As Single
        Dim Sx2 As Single
        Dim Ss As Single
        Dim S11 As Single
        Dim S12 As Single
        Dim S1 As Single
        Dim br As IO.BinaryReader
        Dim str As String
        Dim count As Integer
        Dim rlat As Integer
        Dim rlon As Integer
        dinc = 0.05
        dstart = 24.6
        dend = 50.0
        minc = 0.05
        mstart = -125.0
        mend = -65.0
        ' Gives 509 rows and 1201 columns. CType rounds to the nearest integer, so a Single
        ' quotient slightly below a whole number still counts correctly.
        nLat = CType((dend - dstart) / dinc + 1, Int32)
        nLon = CType((mend - mstart) / minc + 1, Int32)
        lat = 37.72411
        lon = -122.3984
        ' Row 0 holds the highest latitude. For lat 37.72411 this gives floor(754.48) − 492 = 262,
        ' so the row offset is about (508 − 262) · 1201 = 295446. For the longitude, col is
        ' floor(−2447.97) + 2500 = 52.
        row = ((nLat - 1) - (Math.Floor(lat / dinc) - dstart / dinc)) * nLon
        col = Math.Floor(lon / minc) - (mstart / minc)
        br = New IO.BinaryReader(New IO.FileStream(My.Computer.FileSystem.SpecialDirectories.Desktop & "\2003-US-MCE-R1a.bin", IO.FileMode.Open, IO.FileAccess.Read))
        Try
            str = ""
            count = 0
            For rlat = -1 To 0
                For rlon = 0 To 1
                    ' Each record is four 4-byte Singles, or 16 bytes. With rlat −1 the code reads
                    ' the row before, so records 0 and 1 come from that row and records 2 and 3
                    ' from the point's row, each pair at col and col + 1.
                    br.BaseStream.Position = (row + (rlat * nLon) + col + rlon) * 4 * 4
                    For c = 1 To 4
                        s(count, c - 1) = br.ReadSingle()
                        ' The two-section format puts an explicit sign on positive values; zero
                        ' uses the first section and prints +.00.
                        str &= s(count, c - 1).ToString("+#.00;-#.00").PadLeft(10) & "   "
                    Next
                    count += 1
                    str &= vbCrLf
                Next
            Next
        Finally
            ' Closes the file even if a read runs past its end.
            br.Close()
        End Try
        ' Each record holds latitude in slot 0, longitude in slot 1 and the two values in slots 2
        ' and 3. Sx1 and Sx2 interpolate slot 2 across longitude within each row, and Ss then
        ' interpolates between them across latitude. S11, S12 and S1 repeat this with slot 3.
        Sx1 = ((s(1, 2) - s(0, 2)) / (s(1, 1) - s(0, 1))) * (lon - s(0, 1)) + s(0, 2)
        Sx2 = ((s(3, 2) - s(2, 2)) / (s(3, 1) - s(2, 1))) * (lon - s(2, 1)) + s(2, 2)
        Ss = ((Sx2 - Sx1) / (s(2, 0) - s(0, 0))) * (lat - s(0, 0)) + Sx1
        S11 = ((s(1, 3) - s(0, 3)) / (s(1, 1) - s(0, 1))) * (lon - s(0, 1)) + s(0, 3)
        S12 = ((s(3, 3) - s(2, 3)) / (s(3, 1) - s(2, 1))) * (lon - s(2, 1)) + s(2, 3)
        S1 = ((S12 - S11) / (s(2, 0) - s(0, 0))) * (lat - s(0, 0)) + S11
        str &= vbCrLf
        str &= "latitude = " & lat.ToString.PadLeft(10) & vbCrLf
        str &= "longitude = " & lon.ToString.PadLeft(10) & vbCrLf
        str &= "Ss = " & Ss.ToString("+#.00;-#.00").PadLeft(10) & vbCrLf
        str &= "S1 = " & S1.ToString("+#.00;-#.00").PadLeft(10) & vbCrLf
        MsgBox(str)
    End Sub
End Class
