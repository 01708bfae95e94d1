Imports System.Text

Namespace App.Licensing
Partial Friend NotInheritable Class StringTable

    ''' <summary>
    ''' Every method below decodes one fixed slice of this block. The block must hold at least 47450
    ''' bytes, because the furthest slice, TextAt47402Len48, ends at 47402 + 48 = 47450. If the
    ''' block is shorter, GetString throws ArgumentOutOfRangeException for any slice past its end.
    ''' If the block is Nothing, every call throws ArgumentNullException. ReadOnly fixes only the
    ''' array reference, so a write to an element changes every text whose slice covers that byte,
    ''' from the next call on.
    ''' </summary>
    Friend Shared ReadOnly Blob() As Byte
    ''' <summary>
    ''' This must be set before the first call, or every method fails with NullReferenceException.
    ''' It has to be the encoding the block was written in, because decoding the same bytes with
    ''' another encoding returns different text and need not raise any error. Every start and count
    ''' in this class is even, so a new entry should keep both even to stay on the same two-byte
    ''' boundaries as the rest.
    ''' </summary>
    Friend Shared ReadOnly TextEncoding As Encoding

#Region "  GetString Methods  "

    ''' <summary>
    ''' Each call decodes its slice again and returns a new string, with nothing cached, so keep the
    ''' result when it is needed more than once. The two numbers in each method name equal the start
    ''' and count passed to GetString, so change both together.
    ''' </summary>
    Friend Shared Function TextAt26862Len96() As String
        ' GetString reads exactly 96 bytes from 26862 and stops at 26958, the first byte of
        ' TextAt26958Len30, so the two slices form one unbroken run up to 26988. With a fixed
        ' two-byte encoding such as UTF-16 the result is 48 characters. With a variable-width
        ' encoding the length cannot be read off the count.
        Return TextEncoding.GetString(Blob, 26862, 96)
    End Function

    ''' <summary>
    ''' Blob and TextEncoding are Shared ReadOnly, so the language lets them be assigned only in
    ''' their declarations or in a Shared Sub New of this class. Once the type is initialized, no
    ''' caller can swap the block or the encoding. Only the block's contents can still change.
    ''' </summary>
    Friend Shared Function TextAt12496Len138() As String
        ' This slice ends at 12496 + 138 = 12634, and no other method reads bytes 12634 through
        ' 12741. This count could therefore grow by up to 108 bytes before it overlaps
        ' TextAt12742Len12.
        Return TextEncoding.GetString(Blob, 12496, 138)
    End Function

    Friend Shared Function TextAt30870Len92() As String
        ' 30870 + 92 = 30962 begins TextAt30962Len48, which ends at 31010, where TextAt31010Len44
        ' begins. Bytes 30870 to 31054 are therefore read by three methods in a row, with no gap
        ' and no shared byte, and none of the three can grow without taking a neighbour's bytes.
        Return TextEncoding.GetString(Blob, 30870, 92)
    End Function

    ''' <summary>
    ''' This runs to 15682 + 124 = 15806. No method reads the 66 bytes before it, back to the end of
    ''' TextAt15586Len30 at 15616, or the bytes after it, up to TextAt16012Len18.
    ''' </summary>
    Friend Shared Function TextAt15682Len124() As String
        ' A malformed byte sequence in this slice may throw DecoderFallbackException or may become
        ' a replacement character. Which one happens depends on the DecoderFallback carried by
        ' TextEncoding, so the same bad bytes can fail loudly under one encoding object and
        ' silently under another.
        Return TextEncoding.GetString(Blob, 15682, 124)
    End Function

    ''' <summary>
    ''' This ends at 25492 + 130 = 25622, where TextAt25622Len28 begins.
    ''' </summary>
    Friend Shared Function TextAt25492Len130() As String
        Return TextEncoding.GetString(Blob, 25492, 130)
    End Function

    Friend Shared Function TextAt17668Len34() As String
        Return TextEncoding.GetString(Blob, 17668, 34)
    End Function

    ''' <summary>
    ''' This ends at 14676 + 34 = 14710, the first byte of both TextAt14710Len14 and
    ''' TextAt14710Len22. A longer count here would read into the prefix those two share.
    ''' </summary>
    Friend Shared Function TextAt14676Len34() As String
        Return TextEncoding.GetString(Blob, 14676, 34)
    End Function

    Friend Shared Function TextAt12928Len82() As String
        Return TextEncoding.GetString(Blob, 12928, 82)
    End Function

    ''' <summary>
    ''' TextAt10992Len180 ends at 10992 + 180 = 11172, the first byte of this slice. The 212 bytes
    ''' from 10992 to 11204 are split between the two methods with no byte shared, so neither can
    ''' grow toward the other.
    ''' </summary>
    Friend Shared Function TextAt11172Len32() As String
        Return TextEncoding.GetString(Blob, 11172, 32)
    End Function

    ''' <summary>
    ''' Under UTF-16 these four bytes always give a String of Length 2, even when the two code units
    ''' form one surrogate pair that displays as a single character. The slice ends at 44662, 30
    ''' bytes after TextAt44614Len18 ends.
    ''' </summary>
    Friend Shared Function TextAt44658Len4() As String
        Return TextEncoding.GetString(Blob, 44658, 4)
    End Function

    Friend Shared Function TextAt28880Len24() As String
        Return TextEncoding.GetString(Blob, 28880, 24)
    End Function

    Friend Shared Function TextAt17122Len44() As String
        Return TextEncoding.GetString(Blob, 17122, 44)
    End Function

    Friend Shared Function TextAt16112Len32() As String
        Return TextEncoding.GetString(Blob, 16112, 32)
    End Function

    Friend Shared Function TextAt15550Len14() As String
        Return TextEncoding.GetString(Blob, 15550, 14)
    End Function

    Friend Shared Function TextAt13904Len26() As String
        Return TextEncoding.GetString(Blob, 13904, 26)
    End Function

    Friend Shared Function TextAt6436Len20() As String
        Return TextEncoding.GetString(Blob, 6436, 20)
    End Function

    ''' <summary>
    ''' This 56-byte slice is the first part of the 74-byte slice at the same start. TextAt2206Len20
    ''' lies inside both, since 2206 + 20 = 2226 comes before 2182 + 56 = 2238. An edit to bytes
    ''' 2182 through 2256 can change all three texts.
    ''' </summary>
    Friend Shared Function TextAt2182Len56() As String
        ' Under a fixed two-byte encoding this text equals the first 28 characters of
        ' TextAt2182Len74. The exception is when byte 2238 falls between the halves of a UTF-16
        ' surrogate pair: there the cut leaves a lone high surrogate, which the decoder fallback
        ' handles.
        Return TextEncoding.GetString(Blob, 2182, 56)
    End Function

    ''' <summary>
    ''' This ends at 2182 + 74 = 2256, and no method reads from there until 2366, where
    ''' TextAt2366Len72 begins. Widening this count is the only way to reach that range without
    ''' touching another slice.
    ''' </summary>
    Friend Shared Function TextAt2182Len74() As String
        Return TextEncoding.GetString(Blob, 2182, 74)
    End Function

    ''' <summary>
    ''' This ends at 23444 + 72 = 23516, fourteen bytes before TextAt23530Len34 begins.
    ''' </summary>
    Friend Shared Function TextAt23444Len72() As String
        Return TextEncoding.GetString(Blob, 23444, 72)
    End Function

    Friend Shared Function TextAt16652Len18() As String
        Return TextEncoding.GetString(Blob, 16652, 18)
    End Function

    ''' <summary>
    ''' This lies inside TextAt2182Len56 and TextAt2182Len74, so its bytes are shared with them.
    ''' </summary>
    Friend Shared Function TextAt2206Len20() As String
        ' 2206 lies 24 bytes past 2182. Under a two-byte encoding this text is therefore the 10
        ' characters at indexes 12 to 21 of both longer texts that start at 2182.
        Return TextEncoding.GetString(Blob, 2206, 20)
    End Function

    ''' <summary>
    ''' Under a two-byte encoding these 8 bytes give 4 characters. No method reads the bytes from
    ''' 1576, the end of TextAt1460Len116, up to 1872, or from 1880 up to 1996.
    ''' </summary>
    Friend Shared Function TextAt1872Len8() As String
        Return TextEncoding.GetString(Blob, 1872, 8)
    End Function

    ''' <summary>
    ''' The two-byte slices near the start of the block touch each other. Offsets 2 and 4 form one
    ''' unbroken run, and so do 8, 10, 12, 14 and 16, then 26, 28 and 30, and then 56 and 58.
    ''' Widening any of them reads the neighbour's bytes.
    ''' </summary>
    Friend Shared Function TextAt50Len2() As String
        ' This slice belongs to none of those runs. TextAt46Len2 ends at 48, two bytes short of
        ' 50, and the next start after 52 is 56.
        Return TextEncoding.GetString(Blob, 50, 2)
    End Function

    Friend Shared Function TextAt10Len2() As String
        Return TextEncoding.GetString(Blob, 10, 2)
    End Function

    Friend Shared Function TextAt14Len2() As String
        Return TextEncoding.GetString(Blob, 14, 2)
    End Function

    Friend Shared Function TextAt8Len2() As String
        Return TextEncoding.GetString(Blob, 8, 2)
    End Function

    Friend Shared Function TextAt56Len2() As String
        Return TextEncoding.GetString(Blob, 56, 2)
    End Function

    ''' <summary>
    ''' TextAt30Len2 ends at 32, so bytes 32 and 33 separate this from the run at 26, 28 and 30. No
    ''' method reads bytes 36 through 45, so this one stands alone.
    ''' </summary>
    Friend Shared Function TextAt34Len2() As String
        Return TextEncoding.GetString(Blob, 34, 2)
    End Function

    Friend Shared Function TextAt28Len2() As String
        Return TextEncoding.GetString(Blob, 28, 2)
    End Function

    Friend Shared Function TextAt26Len2() As String
        Return TextEncoding.GetString(Blob, 26, 2)
    End Function

    Friend Shared Function TextAt30Len2() As String
        Return TextEncoding.GetString(Blob, 30, 2)
    End Function

    Friend Shared Function TextAt40942Len32() As String
        Return TextEncoding.GetString(Blob, 40942, 32)
    End Function

    ''' <summary>
    ''' TextAt66Len24 ends at 90 and TextAt120Len2 starts at 120. This leaves ten bytes that no
    ''' method reads before this slice and eighteen after it.
    ''' </summary>
    Friend Shared Function TextAt100Len2() As String
        Return TextEncoding.GetString(Blob, 100, 2)
    End Function

    Friend Shared Function TextAt180Len2() As String
        Return TextEncoding.GetString(Blob, 180, 2)
    End Function

    ''' <summary>
    ''' This ends at 414, two bytes before TextAt416Len28, which ends at 444, where TextAt444Len38
    ''' begins. Only the byte pair at 414 keeps this text from joining that run.
    ''' </summary>
    Friend Shared Function TextAt412Len2() As String
        Return TextEncoding.GetString(Blob, 412, 2)
    End Function

    Friend Shared Function TextAt46Len2() As String
        Return TextEncoding.GetString(Blob, 46, 2)
    End Function

    ''' <summary>
    ''' This ends at 1416, two bytes before TextAt1418Len38 begins, so widening this count by more
    ''' than two bytes would take that text's first bytes.
    ''' </summary>
    Friend Shared Function TextAt1414Len2() As String
        Return TextEncoding.GetString(Blob, 1414, 2)
    End Function

    Friend Shared Function TextAt58Len2() As String
        Return TextEncoding.GetString(Blob, 58, 2)
    End Function

    Friend Shared Function TextAt2072Len2() As String
        Return TextEncoding.GetString(Blob, 2072, 2)
    End Function

    Friend Shared Function TextAt12Len2() As String
        Return TextEncoding.GetString(Blob, 12, 2)
    End Function

    ''' <summary>
    ''' This two-byte text stands alone. TextAt8818Len44 ends at 8862, and the next slice,
    ''' TextAt9728Len14, starts at 9728.
    ''' </summary>
    Friend Shared Function TextAt9394Len2() As String
        Return TextEncoding.GetString(Blob, 9394, 2)
    End Function

    Friend Shared Function TextAt322Len2() As String
        Return TextEncoding.GetString(Blob, 322, 2)
    End Function

    ''' <summary>
    ''' This and TextAt136Len2 sit back to back, as do the slices at 322, 324 and 326.
    ''' </summary>
    Friend Shared Function TextAt134Len2() As String
        Return TextEncoding.GetString(Blob, 134, 2)
    End Function

    Friend Shared Function TextAt7242Len2() As String
        Return TextEncoding.GetString(Blob, 7242, 2)
    End Function

    ''' <summary>
    ''' This ends at 8808, ten bytes before TextAt8818Len44 begins, and starts 290 bytes after
    ''' TextAt8462Len54 ends at 8516.
    ''' </summary>
    Friend Shared Function TextAt8806Len2() As String
        Return TextEncoding.GetString(Blob, 8806, 2)
    End Function

    Friend Shared Function TextAt16Len2() As String
        Return TextEncoding.GetString(Blob, 16, 2)
    End Function

    Friend Shared Function TextAt326Len2() As String
        Return TextEncoding.GetString(Blob, 326, 2)
    End Function

    Friend Shared Function TextAt136Len2() As String
        Return TextEncoding.GetString(Blob, 136, 2)
    End Function

    Friend Shared Function TextAt324Len2() As String
        Return TextEncoding.GetString(Blob, 324, 2)
    End Function

    Friend Shared Function TextAt4Len2() As String
        Return TextEncoding.GetString(Blob, 4, 2)
    End Function

    ''' <summary>
    ''' This sits alone between 328, where the run of slices at 322, 324 and 326 ends, and 412,
    ''' where TextAt412Len2 begins.
    ''' </summary>
    Friend Shared Function TextAt380Len2() As String
        Return TextEncoding.GetString(Blob, 380, 2)
    End Function

    ''' <summary>
    ''' This sits alone. TextAt598Len34 ends at 632, and nothing starts before TextAt910Len50 and
    ''' TextAt910Len22 at 910.
    ''' </summary>
    Friend Shared Function TextAt822Len2() As String
        Return TextEncoding.GetString(Blob, 822, 2)
    End Function

    Friend Shared Function TextAt2Len2() As String
        Return TextEncoding.GetString(Blob, 2, 2)
    End Function

    Friend Shared Function TextAt164Len2() As String
        Return TextEncoding.GetString(Blob, 164, 2)
    End Function

    ''' <summary>
    ''' This two-byte text stands alone between TextAt3490Len24, which ends at 3514, and
    ''' TextAt4024Len10.
    ''' </summary>
    Friend Shared Function TextAt3756Len2() As String
        Return TextEncoding.GetString(Blob, 3756, 2)
    End Function

    ''' <summary>
    ''' This lies inside all three slices that start at 1076, since 1084 + 2 = 1086 is below their
    ''' ends at 1108, 1114 and 1142. An edit to bytes 1084 or 1085 changes four texts.
    ''' </summary>
    Friend Shared Function TextAt1084Len2() As String
        Return TextEncoding.GetString(Blob, 1084, 2)
    End Function

    Friend Shared Function TextAt174Len2() As String
        Return TextEncoding.GetString(Blob, 174, 2)
    End Function

    ''' <summary>
    ''' TextAt7242Len2 and this slice both sit alone between TextAt7122Len48, which ends at 7170,
    ''' and TextAt7386Len46. They are 26 bytes apart.
    ''' </summary>
    Friend Shared Function TextAt7270Len2() As String
        Return TextEncoding.GetString(Blob, 7270, 2)
    End Function

    ''' <summary>
    ''' This ends at 7122 + 48 = 7170. Under a two-byte encoding it gives 24 characters.
    ''' </summary>
    Friend Shared Function TextAt7122Len48() As String
        Return TextEncoding.GetString(Blob, 7122, 48)
    End Function

    Friend Shared Function TextAt120Len2() As String
        Return TextEncoding.GetString(Blob, 120, 2)
    End Function

    ''' <summary>
    ''' TextAt13744Len10 ends at 13744 + 10 = 13754, the first byte here. Together the two cover
    ''' 13744 to 13770 with no gap.
    ''' </summary>
    Friend Shared Function TextAt13754Len16() As String
        Return TextEncoding.GetString(Blob, 13754, 16)
    End Function

    Friend Shared Function TextAt47162Len18() As String
        Return TextEncoding.GetString(Blob, 47162, 18)
    End Function

    ''' <summary>
    ''' This ends at 46400. No method reads from the end of TextAt46154Len56 at 46210 up to 46390,
    ''' or from 46400 up to TextAt47052Len40.
    ''' </summary>
    Friend Shared Function TextAt46390Len10() As String
        Return TextEncoding.GetString(Blob, 46390, 10)
    End Function

    ''' <summary>
    ''' This ends at 45118 + 36 = 45154, and the next slice, TextAt45432Len18, begins 278 bytes
    ''' later.
    ''' </summary>
    Friend Shared Function TextAt45118Len36() As String
        Return TextEncoding.GetString(Blob, 45118, 36)
    End Function

    ''' <summary>
    ''' This begins 96 bytes after TextAt5646Len12 ends at 5658, and runs to 5786.
    ''' </summary>
    Friend Shared Function TextAt5754Len32() As String
        Return TextEncoding.GetString(Blob, 5754, 32)
    End Function

    Friend Shared Function TextAt3472Len18() As String
        Return TextEncoding.GetString(Blob, 3472, 18)
    End Function

    ''' <summary>
    ''' TextAt2884Len6 lies inside this slice, which runs to 2858 + 34 = 2892.
    ''' </summary>
    Friend Shared Function TextAt2858Len34() As String
        Return TextEncoding.GetString(Blob, 2858, 34)
    End Function

    Friend Shared Function TextAt13320Len26() As String
        Return TextEncoding.GetString(Blob, 13320, 26)
    End Function

    Friend Shared Function TextAt12742Len12() As String
        Return TextEncoding.GetString(Blob, 12742, 12)
    End Function

    ''' <summary>
    ''' TextAt21342Len20 and TextAt21362Len28 run back to back up to 21390, fourteen bytes before
    ''' this slice. Nothing follows this slice's end at 21444 until TextAt21794Len24.
    ''' </summary>
    Friend Shared Function TextAt21404Len40() As String
        Return TextEncoding.GetString(Blob, 21404, 40)
    End Function

    Friend Shared Function TextAt416Len28() As String
        Return TextEncoding.GetString(Blob, 416, 28)
    End Function

    Friend Shared Function TextAt66Len24() As String
        Return TextEncoding.GetString(Blob, 66, 24)
    End Function

    ''' <summary>
    ''' This ends at 598 + 34 = 632. No method reads the bytes from there up to 910.
    ''' </summary>
    Friend Shared Function TextAt598Len34() As String
        Return TextEncoding.GetString(Blob, 598, 34)
    End Function

    ''' <summary>
    ''' This slice ends at 2158 + 24 = 2182, the first byte of the two slices that start there, so
    ''' it cannot grow without taking their bytes.
    ''' </summary>
    Friend Shared Function TextAt2158Len24() As String
        Return TextEncoding.GetString(Blob, 2158, 24)
    End Function

    ''' <summary>
    ''' This 122-byte slice, which gives 61 characters under a two-byte encoding, ends at 16514. No
    ''' other slice overlaps it.
    ''' </summary>
    Friend Shared Function TextAt16392Len122() As String
        Return TextEncoding.GetString(Blob, 16392, 122)
    End Function

    Friend Shared Function TextAt40562Len28() As String
        Return TextEncoding.GetString(Blob, 40562, 28)
    End Function

    ''' <summary>
    ''' 28658 + 14 = 28672 starts TextAt28672Len38, which ends at 28710, the start of
    ''' TextAt28710Len24.
    ''' </summary>
    Friend Shared Function TextAt28658Len14() As String
        Return TextEncoding.GetString(Blob, 28658, 14)
    End Function

    ''' <summary>
    ''' This sits alone between TextAt28054Len70, which ends at 28124, and TextAt28658Len14.
    ''' </summary>
    Friend Shared Function TextAt28244Len22() As String
        Return TextEncoding.GetString(Blob, 28244, 22)
    End Function

    ''' <summary>
    ''' This ends at 27918 + 14 = 27932, the start of TextAt27932Len14. The two 14-byte slices cover
    ''' 27918 to 27946 between them.
    ''' </summary>
    Friend Shared Function TextAt27918Len14() As String
        Return TextEncoding.GetString(Blob, 27918, 14)
    End Function

    Friend Shared Function TextAt2884Len6() As String
        Return TextEncoding.GetString(Blob, 2884, 6)
    End Function

    ''' <summary>
    ''' These 20 bytes are the first 20 of TextAt10666Len22.
    ''' </summary>
    Friend Shared Function TextAt10666Len20() As String
        Return TextEncoding.GetString(Blob, 10666, 20)
    End Function

    ''' <summary>
    ''' These 22 bytes are the start of TextAt4258Len24. That slice is also the tail of
    ''' TextAt4232Len50, since both end at 4232 + 50 = 4282.
    ''' </summary>
    Friend Shared Function TextAt4258Len22() As String
        Return TextEncoding.GetString(Blob, 4258, 22)
    End Function

    Friend Shared Function TextAt40590Len52() As String
        Return TextEncoding.GetString(Blob, 40590, 52)
    End Function

    ''' <summary>
    ''' TextAt39108Len36 ends at 39144, where TextAt39144Len72 starts. That one ends at 39216,
    ''' twelve bytes short of this slice, which then runs to 39302.
    ''' </summary>
    Friend Shared Function TextAt39228Len74() As String
        Return TextEncoding.GetString(Blob, 39228, 74)
    End Function

    Friend Shared Function TextAt36936Len62() As String
        Return TextEncoding.GetString(Blob, 36936, 62)
    End Function

    ''' <summary>
    ''' TextAt2406Len32 is the last 32 bytes of this slice, and both end at 2438.
    ''' </summary>
    Friend Shared Function TextAt2366Len72() As String
        Return TextEncoding.GetString(Blob, 2366, 72)
    End Function

    ''' <summary>
    ''' TextAt32524Len50 ends at 32524 + 50 = 32574, the first byte here, and this slice ends at
    ''' 32640.
    ''' </summary>
    Friend Shared Function TextAt32574Len66() As String
        Return TextEncoding.GetString(Blob, 32574, 66)
    End Function

    ''' <summary>
    ''' Three methods start at 1076, with counts 32, 38 and 66. The two shorter ones are prefixes of
    ''' the 66-byte one, and TextAt1116Len4 lies inside it from 1116 to 1120. TextAt1040Len36 ends
    ''' at 1040 + 36 = 1076, right where these begin.
    ''' </summary>
    Friend Shared Function TextAt1076Len38() As String
        Return TextEncoding.GetString(Blob, 1076, 38)
    End Function

    Friend Shared Function TextAt1076Len32() As String
        Return TextEncoding.GetString(Blob, 1076, 32)
    End Function

    Friend Shared Function TextAt19058Len12() As String
        Return TextEncoding.GetString(Blob, 19058, 12)
    End Function

    ''' <summary>
    ''' TextAt13516Len48 ends at 13516 + 48 = 13564, so this slice continues that run up to 13576.
    ''' </summary>
    Friend Shared Function TextAt13564Len12() As String
        Return TextEncoding.GetString(Blob, 13564, 12)
    End Function

    ''' <summary>
    ''' This shares its first 72 bytes with TextAt40642Len92, which ends at 40642 + 92 = 40734,
    ''' where TextAt40734Len56 starts. TextAt40530Len32, TextAt40562Len28 and TextAt40590Len52 run
    ''' back to back up to 40642, so no slice in this run can lengthen.
    ''' </summary>
    Friend Shared Function TextAt40642Len72() As String
        Return TextEncoding.GetString(Blob, 40642, 72)
    End Function

    Friend Shared Function TextAt25838Len2() As String
        Return TextEncoding.GetString(Blob, 25838, 2)
    End Function

    Friend Shared Function TextAt31010Len44() As String
        Return TextEncoding.GetString(Blob, 31010, 44)
    End Function

    Friend Shared Function TextAt40642Len92() As String
        Return TextEncoding.GetString(Blob, 40642, 92)
    End Function

    Friend Shared Function TextAt1076Len66() As String
        ' Under a fixed two-byte encoding this gives 33 characters. The 32-byte and 38-byte slices
        ' at 1076 are its first 16 and 19 characters, TextAt1084Len2 is character 4, and
        ' TextAt1116Len4 is characters 20 and 21. This holds unless a cut splits a surrogate pair.
        Return TextEncoding.GetString(Blob, 1076, 66)
    End Function

    ''' <summary>
    ''' TextAt25838Len2 is the last two bytes of this slice, since 25798 + 42 = 25840.
    ''' </summary>
    Friend Shared Function TextAt25798Len42() As String
        Return TextEncoding.GetString(Blob, 25798, 42)
    End Function

    ''' <summary>
    ''' This ends at 46084 + 32 = 46116, 38 bytes before TextAt46154Len56 begins.
    ''' </summary>
    Friend Shared Function TextAt46084Len32() As String
        Return TextEncoding.GetString(Blob, 46084, 32)
    End Function

    ''' <summary>
    ''' TextAt504Len40 ends at 504 + 40 = 544, so this two-byte slice follows it with no gap. A
    ''' longer count there would take this byte pair.
    ''' </summary>
    Friend Shared Function TextAt544Len2() As String
        Return TextEncoding.GetString(Blob, 544, 2)
    End Function

    Friend Shared Function TextAt1996Len8() As String
        Return TextEncoding.GetString(Blob, 1996, 8)
    End Function

    ''' <summary>
    ''' This sits alone between 2438, where TextAt2366Len72 and TextAt2406Len32 end, and
    ''' TextAt2642Len40.
    ''' </summary>
    Friend Shared Function TextAt2568Len10() As String
        Return TextEncoding.GetString(Blob, 2568, 10)
    End Function

    Friend Shared Function TextAt11744Len14() As String
        Return TextEncoding.GetString(Blob, 11744, 14)
    End Function

    Friend Shared Function TextAt18294Len22() As String
        Return TextEncoding.GetString(Blob, 18294, 22)
    End Function

    Friend Shared Function TextAt17990Len18() As String
        Return TextEncoding.GetString(Blob, 17990, 18)
    End Function

    ''' <summary>
    ''' This ends at 17634 + 34 = 17668, where TextAt17668Len34 begins.
    ''' </summary>
    Friend Shared Function TextAt17634Len34() As String
        Return TextEncoding.GetString(Blob, 17634, 34)
    End Function

    ''' <summary>
    ''' This ends at 33000 + 70 = 33070, the start of TextAt33070Len46. Together the two cover 33000
    ''' to 33116.
    ''' </summary>
    Friend Shared Function TextAt33000Len70() As String
        Return TextEncoding.GetString(Blob, 33000, 70)
    End Function

    ''' <summary>
    ''' This ends at 15586 + 30 = 15616. TextAt15550Len14 ends at 15564, 22 bytes before this one
    ''' starts.
    ''' </summary>
    Friend Shared Function TextAt15586Len30() As String
        Return TextEncoding.GetString(Blob, 15586, 30)
    End Function

    Friend Shared Function TextAt12840Len32() As String
        Return TextEncoding.GetString(Blob, 12840, 32)
    End Function

    ''' <summary>
    ''' TextAt1418Len38 ends at 1456, four bytes before this slice, which runs to 1576. Under a
    ''' two-byte encoding it gives 58 characters.
    ''' </summary>
    Friend Shared Function TextAt1460Len116() As String
        Return TextEncoding.GetString(Blob, 1460, 116)
    End Function

    ''' <summary>
    ''' This ends at 14366 + 44 = 14410, and no method reads the bytes from there up to
    ''' TextAt14676Len34.
    ''' </summary>
    Friend Shared Function TextAt14366Len44() As String
        Return TextEncoding.GetString(Blob, 14366, 44)
    End Function

    Friend Shared Function TextAt2406Len32() As String
        Return TextEncoding.GetString(Blob, 2406, 32)
    End Function

    ''' <summary>
    ''' This ends at 36304 + 576 = 36880. From there TextAt36880Len56, TextAt36936Len62 and
    ''' TextAt36998Len64 follow with no gap, so a longer count here would read the start of the next
    ''' text.
    ''' </summary>
    Friend Shared Function TextAt36304Len576() As String
        ' Under a fixed two-byte encoding these 576 bytes give 288 characters. No other method
        ' here reads a longer slice.
        Return TextEncoding.GetString(Blob, 36304, 576)
    End Function

    Friend Shared Function TextAt22788Len16() As String
        Return TextEncoding.GetString(Blob, 22788, 16)
    End Function

    ''' <summary>
    ''' This lies inside TextAt5080Len566, from 5244 to 5252, so an edit to bytes 5244 through 5251
    ''' changes both texts.
    ''' </summary>
    Friend Shared Function TextAt5244Len8() As String
        Return TextEncoding.GetString(Blob, 5244, 8)
    End Function

    Friend Shared Function TextAt30150Len30() As String
        Return TextEncoding.GetString(Blob, 30150, 30)
    End Function

    Friend Shared Function TextAt22304Len22() As String
        Return TextEncoding.GetString(Blob, 22304, 22)
    End Function

    ''' <summary>
    ''' This sits between TextAt21794Len24, which ends at 21818, and TextAt21926Len44, which begins
    ''' 30 bytes after this one ends at 21896.
    ''' </summary>
    Friend Shared Function TextAt21886Len10() As String
        Return TextEncoding.GetString(Blob, 21886, 10)
    End Function

    ''' <summary>
    ''' This runs from 38060 to 38102. TextAt37922Len44 ends at 37966, and nothing starts again
    ''' until TextAt39108Len36.
    ''' </summary>
    Friend Shared Function TextAt38060Len42() As String
        Return TextEncoding.GetString(Blob, 38060, 42)
    End Function

    Friend Shared Function TextAt9728Len14() As String
        Return TextEncoding.GetString(Blob, 9728, 14)
    End Function

    Friend Shared Function TextAt22170Len16() As String
        Return TextEncoding.GetString(Blob, 22170, 16)
    End Function

    ''' <summary>
    ''' This is the longest slice here, and it ends at 5080 + 566 = 5646, exactly where
    ''' TextAt5646Len12 begins. TextAt5084Len4 is taken from inside it. TextAt5056Len24 ends at
    ''' 5080, so the bytes on both sides are already in use.
    ''' </summary>
    Friend Shared Function TextAt5080Len566() As String
        ' With a fixed two-byte encoding these 566 bytes give 283 characters. TextAt5084Len4 is
        ' characters 2 and 3 of that text, and TextAt5244Len8 is characters 82 to 85.
        Return TextEncoding.GetString(Blob, 5080, 566)
    End Function

    Friend Shared Function TextAt40734Len56() As String
        Return TextEncoding.GetString(Blob, 40734, 56)
    End Function

    Friend Shared Function TextAt19262Len16() As String
        Return TextEncoding.GetString(Blob, 19262, 16)
    End Function

    Friend Shared Function TextAt5084Len4() As String
        Return TextEncoding.GetString(Blob, 5084, 4)
    End Function

    ''' <summary>
    ''' This ends at 24210 + 54 = 24264, the start of TextAt24264Len58, which runs to 24322.
    ''' </summary>
    Friend Shared Function TextAt24210Len54() As String
        Return TextEncoding.GetString(Blob, 24210, 54)
    End Function

    ''' <summary>
    ''' This ends at 30512 + 16 = 30528, the start of TextAt30528Len38, which runs to 30566.
    ''' </summary>
    Friend Shared Function TextAt30512Len16() As String
        Return TextEncoding.GetString(Blob, 30512, 16)
    End Function

    ''' <summary>
    ''' This ends at 45432 + 18 = 45450. No method reads from there up to TextAt46084Len32.
    ''' </summary>
    Friend Shared Function TextAt45432Len18() As String
        Return TextEncoding.GetString(Blob, 45432, 18)
    End Function

    Friend Shared Function TextAt26224Len60() As String
        Return TextEncoding.GetString(Blob, 26224, 60)
    End Function

    ''' <summary>
    ''' TextAt24478Len18 ends at 24478 + 18 = 24496, where this slice begins. The run ends at 24510.
    ''' </summary>
    Friend Shared Function TextAt24496Len14() As String
        Return TextEncoding.GetString(Blob, 24496, 14)
    End Function

    Friend Shared Function TextAt3132Len48() As String
        Return TextEncoding.GetString(Blob, 3132, 48)
    End Function

    ''' <summary>
    ''' TextAt26590Len36 ends at 26590 + 36 = 26626, the first byte here, so the pair covers 26590
    ''' to 26642.
    ''' </summary>
    Friend Shared Function TextAt26626Len16() As String
        Return TextEncoding.GetString(Blob, 26626, 16)
    End Function

    Friend Shared Function TextAt28672Len38() As String
        Return TextEncoding.GetString(Blob, 28672, 38)
    End Function

    Friend Shared Function TextAt27932Len14() As String
        Return TextEncoding.GetString(Blob, 27932, 14)
    End Function

    Friend Shared Function TextAt29610Len30() As String
        Return TextEncoding.GetString(Blob, 29610, 30)
    End Function

    Friend Shared Function TextAt5646Len12() As String
        Return TextEncoding.GetString(Blob, 5646, 12)
    End Function

    Friend Shared Function TextAt31574Len48() As String
        Return TextEncoding.GetString(Blob, 31574, 48)
    End Function

    Friend Shared Function TextAt24264Len58() As String
        Return TextEncoding.GetString(Blob, 24264, 58)
    End Function

    Friend Shared Function TextAt39144Len72() As String
        Return TextEncoding.GetString(Blob, 39144, 72)
    End Function

    Friend Shared Function TextAt36880Len56() As String
        Return TextEncoding.GetString(Blob, 36880, 56)
    End Function

    ''' <summary>
    ''' TextAt18518Len8 ends at 18518 + 8 = 18526, where this begins. The run reaches 18588.
    ''' </summary>
    Friend Shared Function TextAt18526Len62() As String
        Return TextEncoding.GetString(Blob, 18526, 62)
    End Function

    Friend Shared Function TextAt32836Len56() As String
        Return TextEncoding.GetString(Blob, 32836, 56)
    End Function

    ''' <summary>
    ''' This starts where TextAt28018Len36 ends and runs to 28054 + 70 = 28124. No method reads from
    ''' there until TextAt28244Len22.
    ''' </summary>
    Friend Shared Function TextAt28054Len70() As String
        Return TextEncoding.GetString(Blob, 28054, 70)
    End Function

    Friend Shared Function TextAt32524Len50() As String
        Return TextEncoding.GetString(Blob, 32524, 50)
    End Function

    Friend Shared Function TextAt8462Len54() As String
        Return TextEncoding.GetString(Blob, 8462, 54)
    End Function

    ''' <summary>
    ''' TextAt6480Len30 is the tail of this slice, and both end at 6510. TextAt6436Len20 ends at
    ''' 6456, where this one starts.
    ''' </summary>
    Friend Shared Function TextAt6456Len54() As String
        Return TextEncoding.GetString(Blob, 6456, 54)
    End Function

    Friend Shared Function TextAt4840Len62() As String
        Return TextEncoding.GetString(Blob, 4840, 62)
    End Function

    ''' <summary>
    ''' This runs to 2032 + 44 = 2076 and contains TextAt2062Len12, which ends at 2074. That slice
    ''' in turn contains TextAt2072Len2.
    ''' </summary>
    Friend Shared Function TextAt2032Len44() As String
        ' Under a two-byte encoding this gives 22 characters. TextAt2062Len12 is characters 15 to
        ' 20, and TextAt2072Len2 is character 20 alone.
        Return TextEncoding.GetString(Blob, 2032, 44)
    End Function

    ''' <summary>
    ''' TextAt910Len22 is the first 22 bytes of this slice, and TextAt940Len20 is its last 20, since
    ''' 940 + 20 = 960 = 910 + 50.
    ''' </summary>
    Friend Shared Function TextAt910Len50() As String
        ' Under a two-byte encoding this gives 25 characters. The first 11 are TextAt910Len22's
        ' and the last 10 are TextAt940Len20's, so characters 11 to 14, bytes 932 to 940, belong
        ' to neither shorter text.
        Return TextEncoding.GetString(Blob, 910, 50)
    End Function

    ''' <summary>
    ''' This ends at 30214 + 42 = 30256, the start of TextAt30256Len18, which runs to 30274.
    ''' </summary>
    Friend Shared Function TextAt30214Len42() As String
        Return TextEncoding.GetString(Blob, 30214, 42)
    End Function

    Friend Shared Function TextAt46154Len56() As String
        Return TextEncoding.GetString(Blob, 46154, 56)
    End Function

    Friend Shared Function TextAt34248Len56() As String
        Return TextEncoding.GetString(Blob, 34248, 56)
    End Function

    Friend Shared Function TextAt44842Len42() As String
        Return TextEncoding.GetString(Blob, 44842, 42)
    End Function

    ''' <summary>
    ''' TextAt34726Len42 ends at 34726 + 42 = 34768, the first byte here. The pair covers 34726 to
    ''' 34892.
    ''' </summary>
    Friend Shared Function TextAt34768Len124() As String
        Return TextEncoding.GetString(Blob, 34768, 124)
    End Function

    ''' <summary>
    ''' Under a two-byte encoding these 306 bytes give 153 characters. No other slice overlaps them.
    ''' The slice ends at 27630, 28 bytes before TextAt27658Len30.
    ''' </summary>
    Friend Shared Function TextAt27324Len306() As String
        Return TextEncoding.GetString(Blob, 27324, 306)
    End Function

    ''' <summary>
    ''' TextAt21204Len40 ends at 21204 + 40 = 21244, where this ten-byte slice begins. It ends at
    ''' 21254.
    ''' </summary>
    Friend Shared Function TextAt21244Len10() As String
        Return TextEncoding.GetString(Blob, 21244, 10)
    End Function

    Friend Shared Function TextAt20852Len26() As String
        Return TextEncoding.GetString(Blob, 20852, 26)
    End Function

    ''' <summary>
    ''' This ends at 3038 + 94 = 3132, where TextAt3132Len48 begins.
    ''' </summary>
    Friend Shared Function TextAt3038Len94() As String
        Return TextEncoding.GetString(Blob, 3038, 94)
    End Function

    ''' <summary>
    ''' TextAt17232Len44 ends at 17232 + 44 = 17276, the start here. This slice then runs to 17370.
    ''' </summary>
    Friend Shared Function TextAt17276Len94() As String
        Return TextEncoding.GetString(Blob, 17276, 94)
    End Function

    ''' <summary>
    ''' This ends at 39592 + 180 = 39772, the start of TextAt39772Len36. That one and
    ''' TextAt39808Len26 lead without a gap into TextAt39834Len48.
    ''' </summary>
    Friend Shared Function TextAt39592Len180() As String
        Return TextEncoding.GetString(Blob, 39592, 180)
    End Function

    Friend Shared Function TextAt10992Len180() As String
        Return TextEncoding.GetString(Blob, 10992, 180)
    End Function

    Friend Shared Function TextAt28710Len24() As String
        Return TextEncoding.GetString(Blob, 28710, 24)
    End Function

    Friend Shared Function TextAt10666Len22() As String
        Return TextEncoding.GetString(Blob, 10666, 22)
    End Function

    Friend Shared Function TextAt4258Len24() As String
        Return TextEncoding.GetString(Blob, 4258, 24)
    End Function

    ''' <summary>
    ''' This ends at 40228 + 188 = 40416. No method reads the 114 bytes from there to
    ''' TextAt40530Len32.
    ''' </summary>
    Friend Shared Function TextAt40228Len188() As String
        Return TextEncoding.GetString(Blob, 40228, 188)
    End Function

    Friend Shared Function TextAt7742Len10() As String
        Return TextEncoding.GetString(Blob, 7742, 10)
    End Function

    ''' <summary>
    ''' TextAt19304Len22 ends at 19304 + 22 = 19326, where this begins. This slice runs to 19370.
    ''' </summary>
    Friend Shared Function TextAt19326Len44() As String
        Return TextEncoding.GetString(Blob, 19326, 44)
    End Function

    Friend Shared Function TextAt25904Len48() As String
        Return TextEncoding.GetString(Blob, 25904, 48)
    End Function

    Friend Shared Function TextAt4232Len50() As String
        Return TextEncoding.GetString(Blob, 4232, 50)
    End Function

    Friend Shared Function TextAt29040Len76() As String
        Return TextEncoding.GetString(Blob, 29040, 76)
    End Function

    ''' <summary>
    ''' This contains TextAt8432Len24 and ends at 8402 + 60 = 8462, where TextAt8462Len54 starts.
    ''' That slice in turn contains TextAt8492Len22.
    ''' </summary>
    Friend Shared Function TextAt8402Len60() As String
        Return TextEncoding.GetString(Blob, 8402, 60)
    End Function

    ''' <summary>
    ''' This ends at 22664 + 18 = 22682, the start of TextAt22682Len48, which runs to 22730.
    ''' </summary>
    Friend Shared Function TextAt22664Len18() As String
        Return TextEncoding.GetString(Blob, 22664, 18)
    End Function

    Friend Shared Function TextAt18676Len22() As String
        Return TextEncoding.GetString(Blob, 18676, 22)
    End Function

    Friend Shared Function TextAt18122Len76() As String
        Return TextEncoding.GetString(Blob, 18122, 76)
    End Function

    ''' <summary>
    ''' This ends at 23794 + 60 = 23854, the start of TextAt23854Len46, which runs to 23900.
    ''' </summary>
    Friend Shared Function TextAt23794Len60() As String
        Return TextEncoding.GetString(Blob, 23794, 60)
    End Function

    ''' <summary>
    ''' This is a prefix of TextAt14710Len22, so an edit inside the first 14 bytes changes both
    ''' texts.
    ''' </summary>
    Friend Shared Function TextAt14710Len14() As String
        ' Under a two-byte encoding these 7 characters are the first 7 of TextAt14710Len22's 11.
        Return TextEncoding.GetString(Blob, 14710, 14)
    End Function

    Friend Shared Function TextAt14710Len22() As String
        Return TextEncoding.GetString(Blob, 14710, 22)
    End Function

    ''' <summary>
    ''' TextAt14070Len40 lies inside this slice, since 14070 + 40 = 14110 comes before 14116.
    ''' </summary>
    Friend Shared Function TextAt14040Len76() As String
        ' Under a two-byte encoding this gives 38 characters, of which TextAt14070Len40 is
        ' characters 15 to 34.
        Return TextEncoding.GetString(Blob, 14040, 76)
    End Function

    Friend Shared Function TextAt18518Len8() As String
        Return TextEncoding.GetString(Blob, 18518, 8)
    End Function

    ''' <summary>
    ''' TextAt10284Len6 is the tail of this slice, and both end at 10290. TextAt10228Len40 ends at
    ''' 10268, where this one starts.
    ''' </summary>
    Friend Shared Function TextAt10268Len22() As String
        Return TextEncoding.GetString(Blob, 10268, 22)
    End Function

    ''' <summary>
    ''' This ends at 41134 + 126 = 41260, and TextAt41294Len48 begins 34 bytes later.
    ''' </summary>
    Friend Shared Function TextAt41134Len126() As String
        Return TextEncoding.GetString(Blob, 41134, 126)
    End Function

    Friend Shared Function TextAt12134Len104() As String
        Return TextEncoding.GetString(Blob, 12134, 104)
    End Function

    Friend Shared Function TextAt4024Len10() As String
        Return TextEncoding.GetString(Blob, 4024, 10)
    End Function

    ''' <summary>
    ''' Under a two-byte encoding these 190 bytes give 95 characters. No method reads from the end
    ''' of TextAt42854Len28 at 42882 up to 42944, or from 43134 up to 44440.
    ''' </summary>
    Friend Shared Function TextAt42944Len190() As String
        Return TextEncoding.GetString(Blob, 42944, 190)
    End Function

    Friend Shared Function TextAt36998Len64() As String
        Return TextEncoding.GetString(Blob, 36998, 64)
    End Function

    ''' <summary>
    ''' TextAt44578Len36 ends at 44578 + 36 = 44614, the start here. The pair runs to 44632.
    ''' </summary>
    Friend Shared Function TextAt44614Len18() As String
        Return TextEncoding.GetString(Blob, 44614, 18)
    End Function

    Friend Shared Function TextAt29912Len12() As String
        Return TextEncoding.GetString(Blob, 29912, 12)
    End Function

    Friend Shared Function TextAt3490Len24() As String
        Return TextEncoding.GetString(Blob, 3490, 24)
    End Function

    ''' <summary>
    ''' This ends at 3298 + 174 = 3472, the start of TextAt3472Len18. That slice ends at 3490, the
    ''' start of TextAt3490Len24.
    ''' </summary>
    Friend Shared Function TextAt3298Len174() As String
        Return TextEncoding.GetString(Blob, 3298, 174)
    End Function

    Friend Shared Function TextAt8492Len22() As String
        Return TextEncoding.GetString(Blob, 8492, 22)
    End Function

    Friend Shared Function TextAt42560Len48() As String
        Return TextEncoding.GetString(Blob, 42560, 48)
    End Function

    Friend Shared Function TextAt41396Len30() As String
        Return TextEncoding.GetString(Blob, 41396, 30)
    End Function

    Friend Shared Function TextAt39808Len26() As String
        Return TextEncoding.GetString(Blob, 39808, 26)
    End Function

    Friend Shared Function TextAt37922Len44() As String
        Return TextEncoding.GetString(Blob, 37922, 44)
    End Function

    ''' <summary>
    ''' This ends at 10018 + 38 = 10056, the start of TextAt10056Len44, which runs to 10100.
    ''' </summary>
    Friend Shared Function TextAt10018Len38() As String
        Return TextEncoding.GetString(Blob, 10018, 38)
    End Function

    Friend Shared Function TextAt34726Len42() As String
        Return TextEncoding.GetString(Blob, 34726, 42)
    End Function

    Friend Shared Function TextAt33708Len26() As String
        Return TextEncoding.GetString(Blob, 33708, 26)
    End Function

    Friend Shared Function TextAt33070Len46() As String
        Return TextEncoding.GetString(Blob, 33070, 46)
    End Function

    Friend Shared Function TextAt32250Len30() As String
        Return TextEncoding.GetString(Blob, 32250, 30)
    End Function

    Friend Shared Function TextAt2062Len12() As String
        Return TextEncoding.GetString(Blob, 2062, 12)
    End Function

    Friend Shared Function TextAt30962Len48() As String
        Return TextEncoding.GetString(Blob, 30962, 48)
    End Function

    Friend Shared Function TextAt29326Len30() As String
        Return TextEncoding.GetString(Blob, 29326, 30)
    End Function

    ''' <summary>
    ''' This ends at 28018 + 36 = 28054, where TextAt28054Len70 begins.
    ''' </summary>
    Friend Shared Function TextAt28018Len36() As String
        Return TextEncoding.GetString(Blob, 28018, 36)
    End Function

    ''' <summary>
    ''' This ends at 21926 + 44 = 21970, the start of TextAt21970Len46, which runs to 22016.
    ''' </summary>
    Friend Shared Function TextAt21926Len44() As String
        Return TextEncoding.GetString(Blob, 21926, 44)
    End Function

    Friend Shared Function TextAt10284Len6() As String
        Return TextEncoding.GetString(Blob, 10284, 6)
    End Function

    ''' <summary>
    ''' This ends at 27790 + 20 = 27810, the start of TextAt27810Len36, which runs to 27846.
    ''' </summary>
    Friend Shared Function TextAt27790Len20() As String
        Return TextEncoding.GetString(Blob, 27790, 20)
    End Function

    ''' <summary>
    ''' TextAt27002Len44 ends at 27002 + 44 = 27046, where this begins. The pair covers 27002 to
    ''' 27064.
    ''' </summary>
    Friend Shared Function TextAt27046Len18() As String
        Return TextEncoding.GetString(Blob, 27046, 18)
    End Function

    Friend Shared Function TextAt23976Len20() As String
        Return TextEncoding.GetString(Blob, 23976, 20)
    End Function

    Friend Shared Function TextAt26050Len26() As String
        Return TextEncoding.GetString(Blob, 26050, 26)
    End Function

    Friend Shared Function TextAt25622Len28() As String
        Return TextEncoding.GetString(Blob, 25622, 28)
    End Function

    Friend Shared Function TextAt23530Len34() As String
        Return TextEncoding.GetString(Blob, 23530, 34)
    End Function

    Friend Shared Function TextAt14070Len40() As String
        Return TextEncoding.GetString(Blob, 14070, 40)
    End Function

    Friend Shared Function TextAt21362Len28() As String
        Return TextEncoding.GetString(Blob, 21362, 28)
    End Function

    Friend Shared Function TextAt21794Len24() As String
        Return TextEncoding.GetString(Blob, 21794, 24)
    End Function

    Friend Shared Function TextAt8432Len24() As String
        Return TextEncoding.GetString(Blob, 8432, 24)
    End Function

    Friend Shared Function TextAt19304Len22() As String
        Return TextEncoding.GetString(Blob, 19304, 22)
    End Function

    Friend Shared Function TextAt17788Len32() As String
        Return TextEncoding.GetString(Blob, 17788, 32)
    End Function

    Friend Shared Function TextAt18030Len32() As String
        Return TextEncoding.GetString(Blob, 18030, 32)
    End Function

    Friend Shared Function TextAt17528Len30() As String
        Return TextEncoding.GetString(Blob, 17528, 30)
    End Function

    Friend Shared Function TextAt16896Len20() As String
        Return TextEncoding.GetString(Blob, 16896, 20)
    End Function

    ''' <summary>
    ''' This ends at 11812 + 20 = 11832, the start of TextAt11832Len32, which runs to 11864.
    ''' </summary>
    Friend Shared Function TextAt11812Len20() As String
        Return TextEncoding.GetString(Blob, 11812, 20)
    End Function

    Friend Shared Function TextAt16012Len18() As String
        Return TextEncoding.GetString(Blob, 16012, 18)
    End Function

    Friend Shared Function TextAt10782Len24() As String
        Return TextEncoding.GetString(Blob, 10782, 24)
    End Function

    ''' <summary>
    ''' This ends at 12472 + 24 = 12496, where TextAt12496Len138 begins.
    ''' </summary>
    Friend Shared Function TextAt12472Len24() As String
        Return TextEncoding.GetString(Blob, 12472, 24)
    End Function

    Friend Shared Function TextAt13744Len10() As String
        Return TextEncoding.GetString(Blob, 13744, 10)
    End Function

    Friend Shared Function TextAt1116Len4() As String
        Return TextEncoding.GetString(Blob, 1116, 4)
    End Function

    Friend Shared Function TextAt13308Len12() As String
        Return TextEncoding.GetString(Blob, 13308, 12)
    End Function

    Friend Shared Function TextAt11600Len6() As String
        Return TextEncoding.GetString(Blob, 11600, 6)
    End Function

    ''' <summary>
    ''' This sits between TextAt12840Len32, which ends at 12872, and TextAt12928Len82, which starts
    ''' at 12872 + 56 = 12928.
    ''' </summary>
    Friend Shared Function TextAt12872Len56() As String
        Return TextEncoding.GetString(Blob, 12872, 56)
    End Function

    ''' <summary>
    ''' TextAt4100Len50 ends at 4150, fourteen bytes before this. TextAt4232Len50 begins 30 bytes
    ''' after this slice ends at 4202.
    ''' </summary>
    Friend Shared Function TextAt4164Len38() As String
        Return TextEncoding.GetString(Blob, 4164, 38)
    End Function

    Friend Shared Function TextAt10228Len40() As String
        Return TextEncoding.GetString(Blob, 10228, 40)
    End Function

    Friend Shared Function TextAt268Len26() As String
        Return TextEncoding.GetString(Blob, 268, 26)
    End Function

    Friend Shared Function TextAt6858Len26() As String
        Return TextEncoding.GetString(Blob, 6858, 26)
    End Function

    ''' <summary>
    ''' TextAt6160Len38 ends at 6160 + 38 = 6198, the start here. The pair covers 6160 to 6224.
    ''' </summary>
    Friend Shared Function TextAt6198Len26() As String
        Return TextEncoding.GetString(Blob, 6198, 26)
    End Function

    Friend Shared Function TextAt5056Len24() As String
        Return TextEncoding.GetString(Blob, 5056, 24)
    End Function

    Friend Shared Function TextAt4394Len60() As String
        Return TextEncoding.GetString(Blob, 4394, 60)
    End Function

    Friend Shared Function TextAt1040Len36() As String
        Return TextEncoding.GetString(Blob, 1040, 36)
    End Function

    ''' <summary>
    ''' This ends at 44752 + 40 = 44792, the start of TextAt44792Len32, which runs to 44824.
    ''' </summary>
    Friend Shared Function TextAt44752Len40() As String
        Return TextEncoding.GetString(Blob, 44752, 40)
    End Function

    Friend Shared Function TextAt47052Len40() As String
        Return TextEncoding.GetString(Blob, 47052, 40)
    End Function

    ''' <summary>
    ''' This ends at 44440 + 28 = 44468, and TextAt44578Len36 starts 110 bytes later.
    ''' </summary>
    Friend Shared Function TextAt44440Len28() As String
        Return TextEncoding.GetString(Blob, 44440, 28)
    End Function

    Friend Shared Function TextAt42854Len28() As String
        Return TextEncoding.GetString(Blob, 42854, 28)
    End Function

    Friend Shared Function TextAt40530Len32() As String
        Return TextEncoding.GetString(Blob, 40530, 32)
    End Function

    Friend Shared Function TextAt41518Len32() As String
        Return TextEncoding.GetString(Blob, 41518, 32)
    End Function

    Friend Shared Function TextAt44792Len32() As String
        Return TextEncoding.GetString(Blob, 44792, 32)
    End Function

    Friend Shared Function TextAt37268Len32() As String
        Return TextEncoding.GetString(Blob, 37268, 32)
    End Function

    Friend Shared Function TextAt40816Len36() As String
        Return TextEncoding.GetString(Blob, 40816, 36)
    End Function

    Friend Shared Function TextAt39772Len36() As String
        Return TextEncoding.GetString(Blob, 39772, 36)
    End Function

    Friend Shared Function TextAt35240Len32() As String
        Return TextEncoding.GetString(Blob, 35240, 32)
    End Function

    Friend Shared Function TextAt37438Len32() As String
        Return TextEncoding.GetString(Blob, 37438, 32)
    End Function

    Friend Shared Function TextAt39108Len36() As String
        Return TextEncoding.GetString(Blob, 39108, 36)
    End Function

    Friend Shared Function TextAt34546Len36() As String
        Return TextEncoding.GetString(Blob, 34546, 36)
    End Function

    Friend Shared Function TextAt27970Len26() As String
        Return TextEncoding.GetString(Blob, 27970, 26)
    End Function

    Friend Shared Function TextAt32954Len36() As String
        Return TextEncoding.GetString(Blob, 32954, 36)
    End Function

    Friend Shared Function TextAt34052Len26() As String
        Return TextEncoding.GetString(Blob, 34052, 26)
    End Function

    Friend Shared Function TextAt31132Len26() As String
        Return TextEncoding.GetString(Blob, 31132, 26)
    End Function

    Friend Shared Function TextAt26958Len30() As String
        Return TextEncoding.GetString(Blob, 26958, 30)
    End Function

    Friend Shared Function TextAt32104Len30() As String
        Return TextEncoding.GetString(Blob, 32104, 30)
    End Function

    Friend Shared Function TextAt27658Len30() As String
        Return TextEncoding.GetString(Blob, 27658, 30)
    End Function

    Friend Shared Function TextAt30256Len18() As String
        Return TextEncoding.GetString(Blob, 30256, 18)
    End Function

    Friend Shared Function TextAt26440Len40() As String
        Return TextEncoding.GetString(Blob, 26440, 40)
    End Function

    Friend Shared Function TextAt21204Len40() As String
        Return TextEncoding.GetString(Blob, 21204, 40)
    End Function

    Friend Shared Function TextAt26590Len36() As String
        Return TextEncoding.GetString(Blob, 26590, 36)
    End Function

    Friend Shared Function TextAt27810Len36() As String
        Return TextEncoding.GetString(Blob, 27810, 36)
    End Function

    Friend Shared Function TextAt22402Len36() As String
        Return TextEncoding.GetString(Blob, 22402, 36)
    End Function

    ''' <summary>
    ''' 18106 + 16 = 18122 starts TextAt18122Len76, which ends at 18198, where TextAt18198Len52
    ''' begins.
    ''' </summary>
    Friend Shared Function TextAt18106Len16() As String
        Return TextEncoding.GetString(Blob, 18106, 16)
    End Function

    Friend Shared Function TextAt21342Len20() As String
        Return TextEncoding.GetString(Blob, 21342, 20)
    End Function

    ''' <summary>
    ''' TextAt20344Len44 ends at 20344 + 44 = 20388, where this begins. The pair covers 20344 to
    ''' 20414.
    ''' </summary>
    Friend Shared Function TextAt20388Len26() As String
        Return TextEncoding.GetString(Blob, 20388, 26)
    End Function

    Friend Shared Function TextAt24478Len18() As String
        Return TextEncoding.GetString(Blob, 24478, 18)
    End Function

    Friend Shared Function TextAt21970Len46() As String
        Return TextEncoding.GetString(Blob, 21970, 46)
    End Function

    Friend Shared Function TextAt22894Len52() As String
        Return TextEncoding.GetString(Blob, 22894, 52)
    End Function

    Friend Shared Function TextAt18198Len52() As String
        Return TextEncoding.GetString(Blob, 18198, 52)
    End Function

    ''' <summary>
    ''' 4730 + 40 = 4770 begins TextAt4770Len40, which ends where TextAt4810Len30 starts. That one
    ''' ends at 4840, the start of TextAt4840Len62.
    ''' </summary>
    Friend Shared Function TextAt4730Len40() As String
        Return TextEncoding.GetString(Blob, 4730, 40)
    End Function

    Friend Shared Function TextAt18388Len36() As String
        Return TextEncoding.GetString(Blob, 18388, 36)
    End Function

    ''' <summary>
    ''' This is the first of a gap-free run. 13232 + 36 = 13268 begins TextAt13268Len40, which runs
    ''' to 13308. TextAt13308Len12 then runs to 13320, where TextAt13320Len26 begins.
    ''' </summary>
    Friend Shared Function TextAt13232Len36() As String
        Return TextEncoding.GetString(Blob, 13232, 36)
    End Function

    Friend Shared Function TextAt17232Len44() As String
        Return TextEncoding.GetString(Blob, 17232, 44)
    End Function

    Friend Shared Function TextAt8818Len44() As String
        Return TextEncoding.GetString(Blob, 8818, 44)
    End Function

    Friend Shared Function TextAt14878Len32() As String
        Return TextEncoding.GetString(Blob, 14878, 32)
    End Function

    Friend Shared Function TextAt11832Len32() As String
        Return TextEncoding.GetString(Blob, 11832, 32)
    End Function

    Friend Shared Function TextAt44578Len36() As String
        Return TextEncoding.GetString(Blob, 44578, 36)
    End Function

    ''' <summary>
    ''' This ends at 4064 + 36 = 4100, the start of TextAt4100Len50, which runs to 4150.
    ''' </summary>
    Friend Shared Function TextAt4064Len36() As String
        Return TextEncoding.GetString(Blob, 4064, 36)
    End Function

    Friend Shared Function TextAt6240Len22() As String
        Return TextEncoding.GetString(Blob, 6240, 22)
    End Function

    ''' <summary>
    ''' TextAt11600Len6 is the last six bytes of this slice, and both end at 11606.
    ''' </summary>
    Friend Shared Function TextAt11582Len24() As String
        ' Under a two-byte encoding this gives 12 characters, and TextAt11600Len6 is characters 9
        ' to 11.
        Return TextEncoding.GetString(Blob, 11582, 24)
    End Function

    Friend Shared Function TextAt4586Len68() As String
        Return TextEncoding.GetString(Blob, 4586, 68)
    End Function

    Friend Shared Function TextAt2642Len40() As String
        Return TextEncoding.GetString(Blob, 2642, 40)
    End Function

    Friend Shared Function TextAt4770Len40() As String
        Return TextEncoding.GetString(Blob, 4770, 40)
    End Function

    Friend Shared Function TextAt504Len40() As String
        Return TextEncoding.GetString(Blob, 504, 40)
    End Function

    Friend Shared Function TextAt6160Len38() As String
        Return TextEncoding.GetString(Blob, 6160, 38)
    End Function

    Friend Shared Function TextAt35166Len38() As String
        Return TextEncoding.GetString(Blob, 35166, 38)
    End Function

    Friend Shared Function TextAt30528Len38() As String
        Return TextEncoding.GetString(Blob, 30528, 38)
    End Function

    ''' <summary>
    ''' This slice sets the minimum block length, because it ends at 47402 + 48 = 47450, the
    ''' furthest end of any method here.
    ''' </summary>
    Friend Shared Function TextAt47402Len48() As String
        ' The slice before it, TextAt47162Len18, ends at 47180, and no method reads bytes 47180 to
        ' 47402.
        Return TextEncoding.GetString(Blob, 47402, 48)
    End Function

    Friend Shared Function TextAt1418Len38() As String
        Return TextEncoding.GetString(Blob, 1418, 38)
    End Function

    Friend Shared Function TextAt444Len38() As String
        Return TextEncoding.GetString(Blob, 444, 38)
    End Function

    Friend Shared Function TextAt35596Len42() As String
        ' This ends at 35596 + 42 = 35638. No method reads from there until TextAt36304Len576
        ' begins.
        Return TextEncoding.GetString(Blob, 35596, 42)
    End Function

    Friend Shared Function TextAt42426Len42() As String
        Return TextEncoding.GetString(Blob, 42426, 42)
    End Function

    Friend Shared Function TextAt17454Len52() As String
        Return TextEncoding.GetString(Blob, 17454, 52)
    End Function

    Friend Shared Function TextAt35328Len52() As String
        Return TextEncoding.GetString(Blob, 35328, 52)
    End Function

    Friend Shared Function TextAt42122Len48() As String
        Return TextEncoding.GetString(Blob, 42122, 48)
    End Function

    Friend Shared Function TextAt41294Len48() As String
        Return TextEncoding.GetString(Blob, 41294, 48)
    End Function

    Friend Shared Function TextAt39834Len48() As String
        ' This closes the gap-free run that starts at 39592, ending it at 39882. No method reads
        ' from there until TextAt40228Len188.
        Return TextEncoding.GetString(Blob, 39834, 48)
    End Function

    Friend Shared Function TextAt33510Len38() As String
        Return TextEncoding.GetString(Blob, 33510, 38)
    End Function

    Friend Shared Function TextAt37152Len40() As String
        Return TextEncoding.GetString(Blob, 37152, 40)
    End Function

    Friend Shared Function TextAt35066Len72() As String
        Return TextEncoding.GetString(Blob, 35066, 72)
    End Function

    Friend Shared Function TextAt33398Len48() As String
        Return TextEncoding.GetString(Blob, 33398, 48)
    End Function

    Friend Shared Function TextAt25968Len44() As String
        ' TextAt25904Len48 ends at 25952, sixteen bytes before this. This slice then runs to
        ' 26012.
        Return TextEncoding.GetString(Blob, 25968, 44)
    End Function

    Friend Shared Function TextAt16964Len52() As String
        Return TextEncoding.GetString(Blob, 16964, 52)
    End Function

    Friend Shared Function TextAt29832Len52() As String
        Return TextEncoding.GetString(Blob, 29832, 52)
    End Function

    Friend Shared Function TextAt22104Len40() As String
        Return TextEncoding.GetString(Blob, 22104, 40)
    End Function

    Friend Shared Function TextAt13268Len40() As String
        Return TextEncoding.GetString(Blob, 13268, 40)
    End Function

    Friend Shared Function TextAt27002Len44() As String
        Return TextEncoding.GetString(Blob, 27002, 44)
    End Function

    Friend Shared Function TextAt17880Len48() As String
        Return TextEncoding.GetString(Blob, 17880, 48)
    End Function

    Friend Shared Function TextAt10056Len44() As String
        Return TextEncoding.GetString(Blob, 10056, 44)
    End Function

    Friend Shared Function TextAt23854Len46() As String
        Return TextEncoding.GetString(Blob, 23854, 46)
    End Function

    Friend Shared Function TextAt22682Len48() As String
        Return TextEncoding.GetString(Blob, 22682, 48)
    End Function

    Friend Shared Function TextAt13516Len48() As String
        Return TextEncoding.GetString(Blob, 13516, 48)
    End Function

    Friend Shared Function TextAt20344Len44() As String
        Return TextEncoding.GetString(Blob, 20344, 44)
    End Function

    ''' <summary>
    ''' This ends at 7386 + 46 = 7432, the start of TextAt7432Len8, which runs to 7440.
    ''' </summary>
    Friend Shared Function TextAt7386Len46() As String
        Return TextEncoding.GetString(Blob, 7386, 46)
    End Function

    Friend Shared Function TextAt17572Len48() As String
        Return TextEncoding.GetString(Blob, 17572, 48)
    End Function

    Friend Shared Function TextAt6480Len30() As String
        Return TextEncoding.GetString(Blob, 6480, 30)
    End Function

    Friend Shared Function TextAt2962Len28() As String
        Return TextEncoding.GetString(Blob, 2962, 28)
    End Function

    ''' <summary>
    ''' TextAt2962Len28 is the tail of this slice, and both end at 2990.
    ''' </summary>
    Friend Shared Function TextAt2952Len38() As String
        ' Under a two-byte encoding this gives 19 characters, of which TextAt2962Len28 is
        ' characters 5 to 18.
        Return TextEncoding.GetString(Blob, 2952, 38)
    End Function

    Friend Shared Function TextAt4810Len30() As String
        Return TextEncoding.GetString(Blob, 4810, 30)
    End Function

    Friend Shared Function TextAt11456Len32() As String
        Return TextEncoding.GetString(Blob, 11456, 32)
    End Function

    Friend Shared Function TextAt10630Len20() As String
        Return TextEncoding.GetString(Blob, 10630, 20)
    End Function

    Friend Shared Function TextAt940Len20() As String
        Return TextEncoding.GetString(Blob, 940, 20)
    End Function

    Friend Shared Function TextAt4100Len50() As String
        Return TextEncoding.GetString(Blob, 4100, 50)
    End Function

    Friend Shared Function TextAt7432Len8() As String
        Return TextEncoding.GetString(Blob, 7432, 8)
    End Function

    ''' <summary>
    ''' Methods are not ordered by offset, so a slice's neighbours and containers have to be found
    ''' by searching for offsets in the method names, not by looking at nearby methods.
    ''' </summary>
    Friend Shared Function TextAt910Len22() As String
        Return TextEncoding.GetString(Blob, 910, 22)
    End Function

#End Region

End Class
End Namespace
