Namespace App.Licensing
Partial Friend NotInheritable Class StringTable

#Region "  Members the callers use  "

    ''' <summary>
    ''' Each name that gives its slice reads that slice of Blob, as the TextAt methods do.
    ''' </summary>
    Friend Shared Function DecodeAt0Len40() As String
        ' Passes Blob, a start of 0 and a count of 40 to TextEncoding.GetString, so the text comes
        ' from positions 0 through 39. Nothing is cached here, so every call runs the decode
        ' again. A caller that needs the text many times, for instance inside a loop, can keep the
        ' result in a local.
        Return TextEncoding.GetString(Blob, 0, 40)
    End Function

    ''' <summary>
    ''' Positions 20 through 23 fall inside the 0-to-39 range that DecodeAt0Len40 reads. The two
    ''' members therefore share some entries of Blob, and a change to those entries shows up in both
    ''' results.
    ''' </summary>
    Friend Shared Function DecodeAt20Len4() As String
        ' The start and count written here have to stay equal to the ones in the member name,
        ' because that name is the only place a caller sees which slice it gets. This slice stops
        ' at 20 + 4 = 24.
        Return TextEncoding.GetString(Blob, 20, 4)
    End Function

    ''' <summary>
    ''' Covers 182 + 8 = 190 and ends well before the next member begins at 256, so it shares no
    ''' entry with its neighbours.
    ''' </summary>
    Friend Shared Function DecodeAt182Len8() As String
        Return TextEncoding.GetString(Blob, 182, 8)
    End Function

    ''' <summary>
    ''' Members are listed by rising start position, so a new slice goes between the two members
    ''' whose starts enclose its own. This one runs from 256 to 268.
    ''' </summary>
    Friend Shared Function DecodeAt256Len12() As String
        Return TextEncoding.GetString(Blob, 256, 12)
    End Function

    ''' <summary>
    ''' Runs from 308 to 344. The next member has the same count of 36 but runs from 374 to 410.
    ''' Equal counts at different starts are separate slices, and nothing in this code ties their
    ''' texts together.
    ''' </summary>
    Friend Shared Function DecodeAt308Len36() As String
        Return TextEncoding.GetString(Blob, 308, 36)
    End Function

    Friend Shared Function DecodeAt374Len36() As String
        Return TextEncoding.GetString(Blob, 374, 36)
    End Function

    ''' <summary>
    ''' A count of 2 is the smallest in this file. The slices at 2158, 5086 and 26178 use it too.
    ''' </summary>
    Friend Shared Function DecodeAt596Len2() As String
        ' Every start and every count in this file is even, as 596 and 2 are here. A new member
        ' laid out the same way keeps that pattern.
        Return TextEncoding.GetString(Blob, 596, 2)
    End Function

    ''' <summary>
    ''' The count 76 recurs at starts 750, 2492, 4654, 7170, 10688, 11906, 13786, 23044, 30622 and
    ''' 46400. Those ranges never overlap, and this first one covers 750 to 826.
    ''' </summary>
    Friend Shared Function DecodeAt750Len76() As String
        Return TextEncoding.GetString(Blob, 750, 76)
    End Function

    ''' <summary>
    ''' Reads 960 to 992. The previous member ends at 826, and the next one starts at 1344.
    ''' </summary>
    Friend Shared Function DecodeAt960Len32() As String
        Return TextEncoding.GetString(Blob, 960, 32)
    End Function

    ''' <summary>
    ''' The count 74 also recurs at several starts. This first one covers 1344 to 1418 and shares no
    ''' entry with any other member.
    ''' </summary>
    Friend Shared Function DecodeAt1344Len74() As String
        Return TextEncoding.GetString(Blob, 1344, 74)
    End Function

    ''' <summary>
    ''' With 152 entries this slice runs from 1784 to 1936. The member at 1850 reads entries 1850 to
    ''' 1857 from the middle of it, so editing either count or start can change how much the two
    ''' share.
    ''' </summary>
    Friend Shared Function DecodeAt1784Len152() As String
        Return TextEncoding.GetString(Blob, 1784, 152)
    End Function

    ''' <summary>
    ''' Since 1850 − 1784 = 66, this slice starts 66 entries into the DecodeAt1784Len152 range. It
    ''' ends at 1858, well before that range stops at 1936.
    ''' </summary>
    Friend Shared Function DecodeAt1850Len8() As String
        Return TextEncoding.GetString(Blob, 1850, 8)
    End Function

    ''' <summary>
    ''' Reads 2006 to 2028, 22 entries. It sits on its own between the 1784 block and the run that
    ''' starts at 2154.
    ''' </summary>
    Friend Shared Function DecodeAt2006Len22() As String
        Return TextEncoding.GetString(Blob, 2006, 22)
    End Function

    ''' <summary>
    ''' Starts a run of three adjacent slices. 2154 + 4 = 2158 is where DecodeAt2158Len2 begins, and
    ''' 2158 + 2 = 2160 is where DecodeAt2160Len22 begins. Together the three cover 2154 to 2182
    ''' with no gap and no overlap.
    ''' </summary>
    Friend Shared Function DecodeAt2154Len4() As String
        Return TextEncoding.GetString(Blob, 2154, 4)
    End Function

    ''' <summary>
    ''' Moving or resizing any slice in the run around 2158 opens a gap or an overlap with its
    ''' neighbours unless their starts move with it.
    ''' </summary>
    Friend Shared Function DecodeAt2158Len2() As String
        Return TextEncoding.GetString(Blob, 2158, 2)
    End Function

    ''' <summary>
    ''' Ends at 2160 + 22 = 2182, the far end of the run that began at 2154.
    ''' </summary>
    Friend Shared Function DecodeAt2160Len22() As String
        Return TextEncoding.GetString(Blob, 2160, 22)
    End Function

    ''' <summary>
    ''' Another adjacent run begins here. 2438 + 30 = 2468, 2468 + 24 = 2492, and 2492 + 76 = 2568
    ''' closes the run.
    ''' </summary>
    Friend Shared Function DecodeAt2438Len30() As String
        Return TextEncoding.GetString(Blob, 2438, 30)
    End Function

    ''' <summary>
    ''' Starts exactly where DecodeAt2438Len30 stops and ends where DecodeAt2492Len76 starts.
    ''' </summary>
    Friend Shared Function DecodeAt2468Len24() As String
        Return TextEncoding.GetString(Blob, 2468, 24)
    End Function

    ''' <summary>
    ''' The last slice of the run from 2438. It ends at 2568, and the next member begins at 2804.
    ''' </summary>
    Friend Shared Function DecodeAt2492Len76() As String
        Return TextEncoding.GetString(Blob, 2492, 76)
    End Function

    ''' <summary>
    ''' Reads 2804 to 2826.
    ''' </summary>
    Friend Shared Function DecodeAt2804Len22() As String
        Return TextEncoding.GetString(Blob, 2804, 22)
    End Function

    ''' <summary>
    ''' Reads 3468 to 3472, one of the slices with a count of 4.
    ''' </summary>
    Friend Shared Function DecodeAt3468Len4() As String
        Return TextEncoding.GetString(Blob, 3468, 4)
    End Function

    ''' <summary>
    ''' Reads 3642 to 3680.
    ''' </summary>
    Friend Shared Function DecodeAt3642Len38() As String
        Return TextEncoding.GetString(Blob, 3642, 38)
    End Function

    ''' <summary>
    ''' Covers 3836 to 3976. DecodeAt3924Len28 reads 3924 to 3952 inside it, 88 entries past this
    ''' start.
    ''' </summary>
    Friend Shared Function DecodeAt3836Len140() As String
        Return TextEncoding.GetString(Blob, 3836, 140)
    End Function

    ''' <summary>
    ''' Ends 24 entries before the enclosing 3836 slice does, since 3976 − 3952 = 24.
    ''' </summary>
    Friend Shared Function DecodeAt3924Len28() As String
        Return TextEncoding.GetString(Blob, 3924, 28)
    End Function

    ''' <summary>
    ''' Reads 4006 to 4022.
    ''' </summary>
    Friend Shared Function DecodeAt4006Len16() As String
        Return TextEncoding.GetString(Blob, 4006, 16)
    End Function

    ''' <summary>
    ''' Reads 4488 to 4528.
    ''' </summary>
    Friend Shared Function DecodeAt4488Len40() As String
        Return TextEncoding.GetString(Blob, 4488, 40)
    End Function

    ''' <summary>
    ''' Reads 4654 to 4730, another slice with a count of 76.
    ''' </summary>
    Friend Shared Function DecodeAt4654Len76() As String
        Return TextEncoding.GetString(Blob, 4654, 76)
    End Function

    ''' <summary>
    ''' Reads 4924 to 4952.
    ''' </summary>
    Friend Shared Function DecodeAt4924Len28() As String
        Return TextEncoding.GetString(Blob, 4924, 28)
    End Function

    ''' <summary>
    ''' Ends at 4998 + 58 = 5056, the same end as DecodeAt5032Len24. The shorter member therefore
    ''' reads the last 24 entries of this one.
    ''' </summary>
    Friend Shared Function DecodeAt4998Len58() As String
        Return TextEncoding.GetString(Blob, 4998, 58)
    End Function

    ''' <summary>
    ''' 5032 + 24 = 5056. Changing the count here alone moves this slice's end off the point it
    ''' shares with the 4998 slice.
    ''' </summary>
    Friend Shared Function DecodeAt5032Len24() As String
        Return TextEncoding.GetString(Blob, 5032, 24)
    End Function

    ''' <summary>
    ''' Reads 5086 to 5088, one of the slices with a count of 2.
    ''' </summary>
    Friend Shared Function DecodeAt5086Len2() As String
        Return TextEncoding.GetString(Blob, 5086, 2)
    End Function

    ''' <summary>
    ''' Reads 5712 to 5754.
    ''' </summary>
    Friend Shared Function DecodeAt5712Len42() As String
        Return TextEncoding.GetString(Blob, 5712, 42)
    End Function

    ''' <summary>
    ''' Reads 5968 to 6002.
    ''' </summary>
    Friend Shared Function DecodeAt5968Len34() As String
        Return TextEncoding.GetString(Blob, 5968, 34)
    End Function

    ''' <summary>
    ''' Reads 6072 to 6108. The next member starts 26 entries later, at 6134.
    ''' </summary>
    Friend Shared Function DecodeAt6072Len36() As String
        Return TextEncoding.GetString(Blob, 6072, 36)
    End Function

    ''' <summary>
    ''' Reads 6134 to 6160.
    ''' </summary>
    Friend Shared Function DecodeAt6134Len26() As String
        Return TextEncoding.GetString(Blob, 6134, 26)
    End Function

    ''' <summary>
    ''' Reads 120 entries, from 6510 to 6630.
    ''' </summary>
    Friend Shared Function DecodeAt6510Len120() As String
        Return TextEncoding.GetString(Blob, 6510, 120)
    End Function

    ''' <summary>
    ''' Reads 6712 to 6750.
    ''' </summary>
    Friend Shared Function DecodeAt6712Len38() As String
        Return TextEncoding.GetString(Blob, 6712, 38)
    End Function

    ''' <summary>
    ''' At 238 entries this slice runs from 6884 to 7122. DecodeAt6884Len4 reads its first 4
    ''' entries, and DecodeAt6886Len12 reads 6886 to 6898, so three members draw on this one range.
    ''' </summary>
    Friend Shared Function DecodeAt6884Len238() As String
        Return TextEncoding.GetString(Blob, 6884, 238)
    End Function

    ''' <summary>
    ''' Shares its start with the 238-entry slice. Members with the same start are ordered by their
    ''' length read as text, which is why Len238 comes before Len4 here.
    ''' </summary>
    Friend Shared Function DecodeAt6884Len4() As String
        Return TextEncoding.GetString(Blob, 6884, 4)
    End Function

    ''' <summary>
    ''' Starts 2 entries after 6884, so it overlaps the Len4 slice at entries 6886 and 6887. The
    ''' whole range 6886 to 6898 lies inside the 238-entry slice.
    ''' </summary>
    Friend Shared Function DecodeAt6886Len12() As String
        Return TextEncoding.GetString(Blob, 6886, 12)
    End Function

    ''' <summary>
    ''' Reads 7170 to 7246, with a count of 76.
    ''' </summary>
    Friend Shared Function DecodeAt7170Len76() As String
        Return TextEncoding.GetString(Blob, 7170, 76)
    End Function

    ''' <summary>
    ''' Reads 7296 to 7364.
    ''' </summary>
    Friend Shared Function DecodeAt7296Len68() As String
        Return TextEncoding.GetString(Blob, 7296, 68)
    End Function

    ''' <summary>
    ''' Covers 500 entries, from 7524 to 8024. Both DecodeAt7582Len16 (7582 to 7598) and
    ''' DecodeAt7744Len8 (7744 to 7752) fall inside it.
    ''' </summary>
    Friend Shared Function DecodeAt7524Len500() As String
        Return TextEncoding.GetString(Blob, 7524, 500)
    End Function

    ''' <summary>
    ''' Starts 58 entries into the 500-entry slice, since 7582 − 7524 = 58.
    ''' </summary>
    Friend Shared Function DecodeAt7582Len16() As String
        Return TextEncoding.GetString(Blob, 7582, 16)
    End Function

    ''' <summary>
    ''' Also lies inside the 7524 slice: 7744 is 220 entries in, and 7752 falls short of 8024.
    ''' </summary>
    Friend Shared Function DecodeAt7744Len8() As String
        Return TextEncoding.GetString(Blob, 7744, 8)
    End Function

    ''' <summary>
    ''' The two members at 8070 differ only in their last 2 entries. This one stops at 8304, and
    ''' DecodeAt8070Len236 stops at 8306.
    ''' </summary>
    Friend Shared Function DecodeAt8070Len234() As String
        Return TextEncoding.GetString(Blob, 8070, 234)
    End Function

    ''' <summary>
    ''' Reads the same range as DecodeAt8070Len234, plus entries 8304 and 8305.
    ''' </summary>
    Friend Shared Function DecodeAt8070Len236() As String
        Return TextEncoding.GetString(Blob, 8070, 236)
    End Function

    ''' <summary>
    ''' Reads 8374 to 8402.
    ''' </summary>
    Friend Shared Function DecodeAt8374Len28() As String
        Return TextEncoding.GetString(Blob, 8374, 28)
    End Function

    ''' <summary>
    ''' Reads 8654 to 8692.
    ''' </summary>
    Friend Shared Function DecodeAt8654Len38() As String
        Return TextEncoding.GetString(Blob, 8654, 38)
    End Function

    ''' <summary>
    ''' Reads 8778 to 8792.
    ''' </summary>
    Friend Shared Function DecodeAt8778Len14() As String
        Return TextEncoding.GetString(Blob, 8778, 14)
    End Function

    ''' <summary>
    ''' Reads 9118 to 9140.
    ''' </summary>
    Friend Shared Function DecodeAt9118Len22() As String
        Return TextEncoding.GetString(Blob, 9118, 22)
    End Function

    ''' <summary>
    ''' 9460 + 28 = 9488, which is where the next member starts, so the two slices are adjacent.
    ''' </summary>
    Friend Shared Function DecodeAt9460Len28() As String
        Return TextEncoding.GetString(Blob, 9460, 28)
    End Function

    ''' <summary>
    ''' Reads 9488 to 9526, directly after the 9460 slice.
    ''' </summary>
    Friend Shared Function DecodeAt9488Len38() As String
        Return TextEncoding.GetString(Blob, 9488, 38)
    End Function

    ''' <summary>
    ''' Reads 9566 to 9640.
    ''' </summary>
    Friend Shared Function DecodeAt9566Len74() As String
        Return TextEncoding.GetString(Blob, 9566, 74)
    End Function

    ''' <summary>
    ''' Reads 142 entries, from 9742 to 9884.
    ''' </summary>
    Friend Shared Function DecodeAt9742Len142() As String
        Return TextEncoding.GetString(Blob, 9742, 142)
    End Function

    ''' <summary>
    ''' Reads 10100 to 10184.
    ''' </summary>
    Friend Shared Function DecodeAt10100Len84() As String
        Return TextEncoding.GetString(Blob, 10100, 84)
    End Function

    ''' <summary>
    ''' Runs from 10338 to 10344. DecodeAt10340Len4 reads its last 4 entries, and both slices end at
    ''' 10344.
    ''' </summary>
    Friend Shared Function DecodeAt10338Len6() As String
        Return TextEncoding.GetString(Blob, 10338, 6)
    End Function

    ''' <summary>
    ''' Starts 2 entries into the 10338 slice and ends at the same point.
    ''' </summary>
    Friend Shared Function DecodeAt10340Len4() As String
        Return TextEncoding.GetString(Blob, 10340, 4)
    End Function

    ''' <summary>
    ''' Reads 10474 to 10510.
    ''' </summary>
    Friend Shared Function DecodeAt10474Len36() As String
        Return TextEncoding.GetString(Blob, 10474, 36)
    End Function

    ''' <summary>
    ''' Reads 10600 to 10630.
    ''' </summary>
    Friend Shared Function DecodeAt10600Len30() As String
        Return TextEncoding.GetString(Blob, 10600, 30)
    End Function

    ''' <summary>
    ''' Reads 10688 to 10764.
    ''' </summary>
    Friend Shared Function DecodeAt10688Len76() As String
        Return TextEncoding.GetString(Blob, 10688, 76)
    End Function

    ''' <summary>
    ''' 10868 + 106 = 10974, which is the start of DecodeAt10974Len18. The two slices read one
    ''' unbroken range from 10868 to 10992.
    ''' </summary>
    Friend Shared Function DecodeAt10868Len106() As String
        Return TextEncoding.GetString(Blob, 10868, 106)
    End Function

    ''' <summary>
    ''' Starts where the 106-entry slice stops and ends at 10992.
    ''' </summary>
    Friend Shared Function DecodeAt10974Len18() As String
        Return TextEncoding.GetString(Blob, 10974, 18)
    End Function

    ''' <summary>
    ''' Reads 11204 to 11236.
    ''' </summary>
    Friend Shared Function DecodeAt11204Len32() As String
        Return TextEncoding.GetString(Blob, 11204, 32)
    End Function

    ''' <summary>
    ''' Reads 11378 to 11416.
    ''' </summary>
    Friend Shared Function DecodeAt11378Len38() As String
        Return TextEncoding.GetString(Blob, 11378, 38)
    End Function

    ''' <summary>
    ''' Reads 11488 to 11562.
    ''' </summary>
    Friend Shared Function DecodeAt11488Len74() As String
        Return TextEncoding.GetString(Blob, 11488, 74)
    End Function

    ''' <summary>
    ''' Reads 11758 to 11764. The next member starts 16 entries later, at 11780.
    ''' </summary>
    Friend Shared Function DecodeAt11758Len6() As String
        Return TextEncoding.GetString(Blob, 11758, 6)
    End Function

    ''' <summary>
    ''' Reads 11780 to 11812.
    ''' </summary>
    Friend Shared Function DecodeAt11780Len32() As String
        Return TextEncoding.GetString(Blob, 11780, 32)
    End Function

    ''' <summary>
    ''' Reads 11906 to 11982.
    ''' </summary>
    Friend Shared Function DecodeAt11906Len76() As String
        Return TextEncoding.GetString(Blob, 11906, 76)
    End Function

    ''' <summary>
    ''' 12376 + 64 = 12440, which is the start of the next member. The pair covers 12376 to 12472.
    ''' </summary>
    Friend Shared Function DecodeAt12376Len64() As String
        Return TextEncoding.GetString(Blob, 12376, 64)
    End Function

    Friend Shared Function DecodeAt12440Len32() As String
        Return TextEncoding.GetString(Blob, 12440, 32)
    End Function

    ''' <summary>
    ''' Reads 12662 to 12704.
    ''' </summary>
    Friend Shared Function DecodeAt12662Len42() As String
        Return TextEncoding.GetString(Blob, 12662, 42)
    End Function

    ''' <summary>
    ''' Reads 13024 to 13098.
    ''' </summary>
    Friend Shared Function DecodeAt13024Len74() As String
        Return TextEncoding.GetString(Blob, 13024, 74)
    End Function

    ''' <summary>
    ''' Reads 13786 to 13862.
    ''' </summary>
    Friend Shared Function DecodeAt13786Len76() As String
        Return TextEncoding.GetString(Blob, 13786, 76)
    End Function

    ''' <summary>
    ''' Reads 14016 to 14040.
    ''' </summary>
    Friend Shared Function DecodeAt14016Len24() As String
        Return TextEncoding.GetString(Blob, 14016, 24)
    End Function

    ''' <summary>
    ''' Reads 14244 to 14264.
    ''' </summary>
    Friend Shared Function DecodeAt14244Len20() As String
        Return TextEncoding.GetString(Blob, 14244, 20)
    End Function

    ''' <summary>
    ''' Begins a run of three adjacent slices: 14502 to 14524, 14524 to 14676, and 14676 to 14696.
    ''' </summary>
    Friend Shared Function DecodeAt14502Len22() As String
        Return TextEncoding.GetString(Blob, 14502, 22)
    End Function

    ''' <summary>
    ''' The middle slice of that run, with 152 entries. Resizing it without moving
    ''' DecodeAt14676Len20 opens a gap or an overlap.
    ''' </summary>
    Friend Shared Function DecodeAt14524Len152() As String
        Return TextEncoding.GetString(Blob, 14524, 152)
    End Function

    ''' <summary>
    ''' Ends the run at 14676 + 20 = 14696.
    ''' </summary>
    Friend Shared Function DecodeAt14676Len20() As String
        Return TextEncoding.GetString(Blob, 14676, 20)
    End Function

    ''' <summary>
    ''' Another run of three. 15616 + 14 = 15630, 15630 + 24 = 15654, and 15654 + 28 = 15682.
    ''' </summary>
    Friend Shared Function DecodeAt15616Len14() As String
        Return TextEncoding.GetString(Blob, 15616, 14)
    End Function

    Friend Shared Function DecodeAt15630Len24() As String
        Return TextEncoding.GetString(Blob, 15630, 24)
    End Function

    ''' <summary>
    ''' The last of the run from 15616. It ends at 15682.
    ''' </summary>
    Friend Shared Function DecodeAt15654Len28() As String
        Return TextEncoding.GetString(Blob, 15654, 28)
    End Function

    ''' <summary>
    ''' Reads 100 entries, from 15832 to 15932.
    ''' </summary>
    Friend Shared Function DecodeAt15832Len100() As String
        Return TextEncoding.GetString(Blob, 15832, 100)
    End Function

    ''' <summary>
    ''' 16158 + 26 = 16184, which is where the 84-entry slice starts. Together the two cover 16158
    ''' to 16268.
    ''' </summary>
    Friend Shared Function DecodeAt16158Len26() As String
        Return TextEncoding.GetString(Blob, 16158, 26)
    End Function

    Friend Shared Function DecodeAt16184Len84() As String
        Return TextEncoding.GetString(Blob, 16184, 84)
    End Function

    ''' <summary>
    ''' Reads 16314 to 16352.
    ''' </summary>
    Friend Shared Function DecodeAt16314Len38() As String
        Return TextEncoding.GetString(Blob, 16314, 38)
    End Function

    ''' <summary>
    ''' Reads 16848 to 16872.
    ''' </summary>
    Friend Shared Function DecodeAt16848Len24() As String
        Return TextEncoding.GetString(Blob, 16848, 24)
    End Function

    ''' <summary>
    ''' Reads 17052 to 17122.
    ''' </summary>
    Friend Shared Function DecodeAt17052Len70() As String
        Return TextEncoding.GetString(Blob, 17052, 70)
    End Function

    ''' <summary>
    ''' Reads 17422 to 17454.
    ''' </summary>
    Friend Shared Function DecodeAt17422Len32() As String
        Return TextEncoding.GetString(Blob, 17422, 32)
    End Function

    ''' <summary>
    ''' Two members start at 17506. This one covers 17506 to 17520 and DecodeAt17506Len22 covers
    ''' 17506 to 17528, so the first 14 entries are common to both.
    ''' </summary>
    Friend Shared Function DecodeAt17506Len14() As String
        Return TextEncoding.GetString(Blob, 17506, 14)
    End Function

    Friend Shared Function DecodeAt17506Len22() As String
        Return TextEncoding.GetString(Blob, 17506, 22)
    End Function

    ''' <summary>
    ''' Reads 17928 to 17940.
    ''' </summary>
    Friend Shared Function DecodeAt17928Len12() As String
        Return TextEncoding.GetString(Blob, 17928, 12)
    End Function

    ''' <summary>
    ''' Reads 18062 to 18080.
    ''' </summary>
    Friend Shared Function DecodeAt18062Len18() As String
        Return TextEncoding.GetString(Blob, 18062, 18)
    End Function

    ''' <summary>
    ''' Reads 18264 to 18294.
    ''' </summary>
    Friend Shared Function DecodeAt18264Len30() As String
        Return TextEncoding.GetString(Blob, 18264, 30)
    End Function

    ''' <summary>
    ''' Reads 18316 to 18388.
    ''' </summary>
    Friend Shared Function DecodeAt18316Len72() As String
        Return TextEncoding.GetString(Blob, 18316, 72)
    End Function

    ''' <summary>
    ''' Reads 18444 to 18464.
    ''' </summary>
    Friend Shared Function DecodeAt18444Len20() As String
        Return TextEncoding.GetString(Blob, 18444, 20)
    End Function

    ''' <summary>
    ''' Reads 18698 to 18740.
    ''' </summary>
    Friend Shared Function DecodeAt18698Len42() As String
        Return TextEncoding.GetString(Blob, 18698, 42)
    End Function

    ''' <summary>
    ''' Reads 18924 to 18944.
    ''' </summary>
    Friend Shared Function DecodeAt18924Len20() As String
        Return TextEncoding.GetString(Blob, 18924, 20)
    End Function

    ''' <summary>
    ''' Reads 402 entries, from 19370 to 19772.
    ''' </summary>
    Friend Shared Function DecodeAt19370Len402() As String
        Return TextEncoding.GetString(Blob, 19370, 402)
    End Function

    ''' <summary>
    ''' Covers 20336 to 20344. DecodeAt20338Len4 reads 20338 to 20342, leaving 2 entries of this
    ''' slice on each side.
    ''' </summary>
    Friend Shared Function DecodeAt20336Len8() As String
        Return TextEncoding.GetString(Blob, 20336, 8)
    End Function

    Friend Shared Function DecodeAt20338Len4() As String
        Return TextEncoding.GetString(Blob, 20338, 4)
    End Function

    ''' <summary>
    ''' Reads 21308 to 21342.
    ''' </summary>
    Friend Shared Function DecodeAt21308Len34() As String
        Return TextEncoding.GetString(Blob, 21308, 34)
    End Function

    ''' <summary>
    ''' Reads 21498 to 21526.
    ''' </summary>
    Friend Shared Function DecodeAt21498Len28() As String
        Return TextEncoding.GetString(Blob, 21498, 28)
    End Function

    ''' <summary>
    ''' Reads 21640 to 21682.
    ''' </summary>
    Friend Shared Function DecodeAt21640Len42() As String
        Return TextEncoding.GetString(Blob, 21640, 42)
    End Function

    ''' <summary>
    ''' Reads 21748 to 21794.
    ''' </summary>
    Friend Shared Function DecodeAt21748Len46() As String
        Return TextEncoding.GetString(Blob, 21748, 46)
    End Function

    ''' <summary>
    ''' Reads 22374 to 22402.
    ''' </summary>
    Friend Shared Function DecodeAt22374Len28() As String
        Return TextEncoding.GetString(Blob, 22374, 28)
    End Function

    ''' <summary>
    ''' Reads 22804 to 22870.
    ''' </summary>
    Friend Shared Function DecodeAt22804Len66() As String
        Return TextEncoding.GetString(Blob, 22804, 66)
    End Function

    ''' <summary>
    ''' Reads 23044 to 23120.
    ''' </summary>
    Friend Shared Function DecodeAt23044Len76() As String
        Return TextEncoding.GetString(Blob, 23044, 76)
    End Function

    ''' <summary>
    ''' Reads 23370 to 23386.
    ''' </summary>
    Friend Shared Function DecodeAt23370Len16() As String
        Return TextEncoding.GetString(Blob, 23370, 16)
    End Function

    ''' <summary>
    ''' Reads 23584 to 23624.
    ''' </summary>
    Friend Shared Function DecodeAt23584Len40() As String
        Return TextEncoding.GetString(Blob, 23584, 40)
    End Function

    ''' <summary>
    ''' 23932 + 44 = 23976, so the 20 entries up to 23996 are read by no member here.
    ''' </summary>
    Friend Shared Function DecodeAt23932Len44() As String
        Return TextEncoding.GetString(Blob, 23932, 44)
    End Function

    ''' <summary>
    ''' Reads 23996 to 24020.
    ''' </summary>
    Friend Shared Function DecodeAt23996Len24() As String
        Return TextEncoding.GetString(Blob, 23996, 24)
    End Function

    ''' <summary>
    ''' Reads 24382 to 24430.
    ''' </summary>
    Friend Shared Function DecodeAt24382Len48() As String
        Return TextEncoding.GetString(Blob, 24382, 48)
    End Function

    ''' <summary>
    ''' Reads 496 entries, from 24844 to 25340.
    ''' </summary>
    Friend Shared Function DecodeAt24844Len496() As String
        Return TextEncoding.GetString(Blob, 24844, 496)
    End Function

    ''' <summary>
    ''' Reads 25390 to 25486.
    ''' </summary>
    Friend Shared Function DecodeAt25390Len96() As String
        Return TextEncoding.GetString(Blob, 25390, 96)
    End Function

    ''' <summary>
    ''' Reads 25650 to 25694.
    ''' </summary>
    Friend Shared Function DecodeAt25650Len44() As String
        Return TextEncoding.GetString(Blob, 25650, 44)
    End Function

    ''' <summary>
    ''' Starts a run: 26076 to 26114, then 26114 to 26168, then 26168 to 26182. DecodeAt26178Len2
    ''' then reads 26178 and 26179 from inside the last of these.
    ''' </summary>
    Friend Shared Function DecodeAt26076Len38() As String
        Return TextEncoding.GetString(Blob, 26076, 38)
    End Function

    Friend Shared Function DecodeAt26114Len54() As String
        Return TextEncoding.GetString(Blob, 26114, 54)
    End Function

    ''' <summary>
    ''' Ends at 26168 + 14 = 26182, which completes the run from 26076.
    ''' </summary>
    Friend Shared Function DecodeAt26168Len14() As String
        Return TextEncoding.GetString(Blob, 26168, 14)
    End Function

    ''' <summary>
    ''' 26178 − 26168 = 10, so these two entries are the 11th and 12th of the 14-entry slice at
    ''' 26168.
    ''' </summary>
    Friend Shared Function DecodeAt26178Len2() As String
        Return TextEncoding.GetString(Blob, 26178, 2)
    End Function

    ''' <summary>
    ''' Reads 26508 to 26590.
    ''' </summary>
    Friend Shared Function DecodeAt26508Len82() As String
        Return TextEncoding.GetString(Blob, 26508, 82)
    End Function

    ''' <summary>
    ''' Reads 26788 to 26826.
    ''' </summary>
    Friend Shared Function DecodeAt26788Len38() As String
        Return TextEncoding.GetString(Blob, 26788, 38)
    End Function

    ''' <summary>
    ''' Reads 27188 to 27260.
    ''' </summary>
    Friend Shared Function DecodeAt27188Len72() As String
        Return TextEncoding.GetString(Blob, 27188, 72)
    End Function

    ''' <summary>
    ''' Reads 27688 to 27762.
    ''' </summary>
    Friend Shared Function DecodeAt27688Len74() As String
        Return TextEncoding.GetString(Blob, 27688, 74)
    End Function

    ''' <summary>
    ''' Reads 27846 to 27868.
    ''' </summary>
    Friend Shared Function DecodeAt27846Len22() As String
        Return TextEncoding.GetString(Blob, 27846, 22)
    End Function

    ''' <summary>
    ''' Reads 27996 to 28018.
    ''' </summary>
    Friend Shared Function DecodeAt27996Len22() As String
        Return TextEncoding.GetString(Blob, 27996, 22)
    End Function

    ''' <summary>
    ''' Two members start at 28124. This one reads 12 entries, to 28136, and DecodeAt28124Len20
    ''' reads 20, to 28144, so the first 12 are common.
    ''' </summary>
    Friend Shared Function DecodeAt28124Len12() As String
        Return TextEncoding.GetString(Blob, 28124, 12)
    End Function

    Friend Shared Function DecodeAt28124Len20() As String
        Return TextEncoding.GetString(Blob, 28124, 20)
    End Function

    ''' <summary>
    ''' Reads 28498 to 28598.
    ''' </summary>
    Friend Shared Function DecodeAt28498Len100() As String
        Return TextEncoding.GetString(Blob, 28498, 100)
    End Function

    ''' <summary>
    ''' Reads 28638 to 28658.
    ''' </summary>
    Friend Shared Function DecodeAt28638Len20() As String
        Return TextEncoding.GetString(Blob, 28638, 20)
    End Function

    ''' <summary>
    ''' Reads 28734 to 28768.
    ''' </summary>
    Friend Shared Function DecodeAt28734Len34() As String
        Return TextEncoding.GetString(Blob, 28734, 34)
    End Function

    ''' <summary>
    ''' A run of four adjacent slices. 28880 + 38 = 28918, + 20 = 28938, + 74 = 29012, + 20 = 29032.
    ''' </summary>
    Friend Shared Function DecodeAt28880Len38() As String
        Return TextEncoding.GetString(Blob, 28880, 38)
    End Function

    Friend Shared Function DecodeAt28918Len20() As String
        Return TextEncoding.GetString(Blob, 28918, 20)
    End Function

    Friend Shared Function DecodeAt28938Len74() As String
        Return TextEncoding.GetString(Blob, 28938, 74)
    End Function

    ''' <summary>
    ''' The last of the run from 28880. It ends at 29032.
    ''' </summary>
    Friend Shared Function DecodeAt29012Len20() As String
        Return TextEncoding.GetString(Blob, 29012, 20)
    End Function

    ''' <summary>
    ''' 29226 + 86 = 29312, which is the start of the 14-entry slice that ends at 29326.
    ''' </summary>
    Friend Shared Function DecodeAt29226Len86() As String
        Return TextEncoding.GetString(Blob, 29226, 86)
    End Function

    Friend Shared Function DecodeAt29312Len14() As String
        Return TextEncoding.GetString(Blob, 29312, 14)
    End Function

    ''' <summary>
    ''' Reads 29702 to 29728.
    ''' </summary>
    Friend Shared Function DecodeAt29702Len26() As String
        Return TextEncoding.GetString(Blob, 29702, 26)
    End Function

    ''' <summary>
    ''' Reads 29884 to 29912.
    ''' </summary>
    Friend Shared Function DecodeAt29884Len28() As String
        Return TextEncoding.GetString(Blob, 29884, 28)
    End Function

    ''' <summary>
    ''' 30274 + 74 = 30348, which is where the 82-entry slice begins. Together the two cover 30274
    ''' to 30430.
    ''' </summary>
    Friend Shared Function DecodeAt30274Len74() As String
        Return TextEncoding.GetString(Blob, 30274, 74)
    End Function

    Friend Shared Function DecodeAt30348Len82() As String
        Return TextEncoding.GetString(Blob, 30348, 82)
    End Function

    ''' <summary>
    ''' Reads 30622 to 30698.
    ''' </summary>
    Friend Shared Function DecodeAt30622Len76() As String
        Return TextEncoding.GetString(Blob, 30622, 76)
    End Function

    ''' <summary>
    ''' 30758 + 88 = 30846, which is the start of DecodeAt30846Len24.
    ''' </summary>
    Friend Shared Function DecodeAt30758Len88() As String
        Return TextEncoding.GetString(Blob, 30758, 88)
    End Function

    Friend Shared Function DecodeAt30846Len24() As String
        Return TextEncoding.GetString(Blob, 30846, 24)
    End Function

    ''' <summary>
    ''' Reads 31054 to 31074.
    ''' </summary>
    Friend Shared Function DecodeAt31054Len20() As String
        Return TextEncoding.GetString(Blob, 31054, 20)
    End Function

    ''' <summary>
    ''' Reads 31478 to 31574.
    ''' </summary>
    Friend Shared Function DecodeAt31478Len96() As String
        Return TextEncoding.GetString(Blob, 31478, 96)
    End Function

    ''' <summary>
    ''' 31972 + 44 = 32016, and 32016 + 20 = 32036, which is where three members begin.
    ''' </summary>
    Friend Shared Function DecodeAt31972Len44() As String
        Return TextEncoding.GetString(Blob, 31972, 44)
    End Function

    Friend Shared Function DecodeAt32016Len20() As String
        Return TextEncoding.GetString(Blob, 32016, 20)
    End Function

    ''' <summary>
    ''' The three members at 32036 are nested. Len6 reads 32036 to 32042, Len10 reads to 32046, and
    ''' Len18 reads to 32054, so each range holds the shorter ones.
    ''' </summary>
    Friend Shared Function DecodeAt32036Len10() As String
        Return TextEncoding.GetString(Blob, 32036, 10)
    End Function

    Friend Shared Function DecodeAt32036Len18() As String
        Return TextEncoding.GetString(Blob, 32036, 18)
    End Function

    ''' <summary>
    ''' Listed last of the three because "6" follows "10" and "18" when lengths are compared as
    ''' text.
    ''' </summary>
    Friend Shared Function DecodeAt32036Len6() As String
        Return TextEncoding.GetString(Blob, 32036, 6)
    End Function

    ''' <summary>
    ''' Reads 32146 to 32186.
    ''' </summary>
    Friend Shared Function DecodeAt32146Len40() As String
        Return TextEncoding.GetString(Blob, 32146, 40)
    End Function

    ''' <summary>
    ''' A run of four adjacent slices. 32302 + 18 = 32320, + 74 = 32394, + 18 = 32412, + 112 =
    ''' 32524.
    ''' </summary>
    Friend Shared Function DecodeAt32302Len18() As String
        Return TextEncoding.GetString(Blob, 32302, 18)
    End Function

    Friend Shared Function DecodeAt32320Len74() As String
        Return TextEncoding.GetString(Blob, 32320, 74)
    End Function

    Friend Shared Function DecodeAt32394Len18() As String
        Return TextEncoding.GetString(Blob, 32394, 18)
    End Function

    ''' <summary>
    ''' Closes the run from 32302 at 32524.
    ''' </summary>
    Friend Shared Function DecodeAt32412Len112() As String
        Return TextEncoding.GetString(Blob, 32412, 112)
    End Function

    ''' <summary>
    ''' Reads 32640 to 32644.
    ''' </summary>
    Friend Shared Function DecodeAt32640Len4() As String
        Return TextEncoding.GetString(Blob, 32640, 4)
    End Function

    ''' <summary>
    ''' Reads 32818 to 32836.
    ''' </summary>
    Friend Shared Function DecodeAt32818Len18() As String
        Return TextEncoding.GetString(Blob, 32818, 18)
    End Function

    ''' <summary>
    ''' Two members start at 33496. This one reads 12 entries, to 33508, and the other reads 14, to
    ''' 33510.
    ''' </summary>
    Friend Shared Function DecodeAt33496Len12() As String
        Return TextEncoding.GetString(Blob, 33496, 12)
    End Function

    Friend Shared Function DecodeAt33496Len14() As String
        Return TextEncoding.GetString(Blob, 33496, 14)
    End Function

    ''' <summary>
    ''' Reads 34184 to 34236.
    ''' </summary>
    Friend Shared Function DecodeAt34184Len52() As String
        Return TextEncoding.GetString(Blob, 34184, 52)
    End Function

    ''' <summary>
    ''' Reads 34380 to 34402.
    ''' </summary>
    Friend Shared Function DecodeAt34380Len22() As String
        Return TextEncoding.GetString(Blob, 34380, 22)
    End Function

    ''' <summary>
    ''' Reads 34424 to 34502.
    ''' </summary>
    Friend Shared Function DecodeAt34424Len78() As String
        Return TextEncoding.GetString(Blob, 34424, 78)
    End Function

    ''' <summary>
    ''' Reads 34716 to 34726.
    ''' </summary>
    Friend Shared Function DecodeAt34716Len10() As String
        Return TextEncoding.GetString(Blob, 34716, 10)
    End Function

    ''' <summary>
    ''' Reads 34960 to 34970.
    ''' </summary>
    Friend Shared Function DecodeAt34960Len10() As String
        Return TextEncoding.GetString(Blob, 34960, 10)
    End Function

    ''' <summary>
    ''' Reads 35150 to 35166.
    ''' </summary>
    Friend Shared Function DecodeAt35150Len16() As String
        Return TextEncoding.GetString(Blob, 35150, 16)
    End Function

    ''' <summary>
    ''' Reads 35204 to 35240.
    ''' </summary>
    Friend Shared Function DecodeAt35204Len36() As String
        Return TextEncoding.GetString(Blob, 35204, 36)
    End Function

    ''' <summary>
    ''' Reads 35424 to 35490.
    ''' </summary>
    Friend Shared Function DecodeAt35424Len66() As String
        Return TextEncoding.GetString(Blob, 35424, 66)
    End Function

    ''' <summary>
    ''' Reads 35552 to 35596.
    ''' </summary>
    Friend Shared Function DecodeAt35552Len44() As String
        Return TextEncoding.GetString(Blob, 35552, 44)
    End Function

    ''' <summary>
    ''' The previous member ends at 35596, so the 1994 entries up to 37590 are read by no member
    ''' here.
    ''' </summary>
    Friend Shared Function DecodeAt37590Len44() As String
        Return TextEncoding.GetString(Blob, 37590, 44)
    End Function

    ''' <summary>
    ''' Reads 866 entries, from 38148 to 39014, the longest slice in this file.
    ''' </summary>
    Friend Shared Function DecodeAt38148Len866() As String
        Return TextEncoding.GetString(Blob, 38148, 866)
    End Function

    ''' <summary>
    ''' Reads 40064 to 40084.
    ''' </summary>
    Friend Shared Function DecodeAt40064Len20() As String
        Return TextEncoding.GetString(Blob, 40064, 20)
    End Function

    ''' <summary>
    ''' Reads 40154 to 40228.
    ''' </summary>
    Friend Shared Function DecodeAt40154Len74() As String
        Return TextEncoding.GetString(Blob, 40154, 74)
    End Function

    ''' <summary>
    ''' 40454 + 10 = 40464, which is the start of the 66-entry slice. Together the two reach 40530.
    ''' </summary>
    Friend Shared Function DecodeAt40454Len10() As String
        Return TextEncoding.GetString(Blob, 40454, 10)
    End Function

    Friend Shared Function DecodeAt40464Len66() As String
        Return TextEncoding.GetString(Blob, 40464, 66)
    End Function

    ''' <summary>
    ''' Reads 40974 to 41054.
    ''' </summary>
    Friend Shared Function DecodeAt40974Len80() As String
        Return TextEncoding.GetString(Blob, 40974, 80)
    End Function

    ''' <summary>
    ''' Reads 41092 to 41134.
    ''' </summary>
    Friend Shared Function DecodeAt41092Len42() As String
        Return TextEncoding.GetString(Blob, 41092, 42)
    End Function

    ''' <summary>
    ''' Reads 41648 to 41672.
    ''' </summary>
    Friend Shared Function DecodeAt41648Len24() As String
        Return TextEncoding.GetString(Blob, 41648, 24)
    End Function

    ''' <summary>
    ''' 41736 + 12 = 41748, which is the start of the next slice. That slice ends at 41814.
    ''' </summary>
    Friend Shared Function DecodeAt41736Len12() As String
        Return TextEncoding.GetString(Blob, 41736, 12)
    End Function

    Friend Shared Function DecodeAt41748Len66() As String
        Return TextEncoding.GetString(Blob, 41748, 66)
    End Function

    ''' <summary>
    ''' Reads 41946 to 41964.
    ''' </summary>
    Friend Shared Function DecodeAt41946Len18() As String
        Return TextEncoding.GetString(Blob, 41946, 18)
    End Function

    ''' <summary>
    ''' Reads 41986 to 41996.
    ''' </summary>
    Friend Shared Function DecodeAt41986Len10() As String
        Return TextEncoding.GetString(Blob, 41986, 10)
    End Function

    ''' <summary>
    ''' Reads 42170 to 42186.
    ''' </summary>
    Friend Shared Function DecodeAt42170Len16() As String
        Return TextEncoding.GetString(Blob, 42170, 16)
    End Function

    ''' <summary>
    ''' Reads 42240 to 42298.
    ''' </summary>
    Friend Shared Function DecodeAt42240Len58() As String
        Return TextEncoding.GetString(Blob, 42240, 58)
    End Function

    ''' <summary>
    ''' Reads 42468 to 42498.
    ''' </summary>
    Friend Shared Function DecodeAt42468Len30() As String
        Return TextEncoding.GetString(Blob, 42468, 30)
    End Function

    ''' <summary>
    ''' A run of four long slices. 43336 + 268 = 43604, + 398 = 44002, + 266 = 44268, + 34 = 44302,
    ''' which is 966 entries in all.
    ''' </summary>
    Friend Shared Function DecodeAt43336Len268() As String
        Return TextEncoding.GetString(Blob, 43336, 268)
    End Function

    ''' <summary>
    ''' The 398-entry middle slice of that run. Its start and end are pinned by the slices on either
    ''' side.
    ''' </summary>
    Friend Shared Function DecodeAt43604Len398() As String
        Return TextEncoding.GetString(Blob, 43604, 398)
    End Function

    Friend Shared Function DecodeAt44002Len266() As String
        Return TextEncoding.GetString(Blob, 44002, 266)
    End Function

    Friend Shared Function DecodeAt44268Len34() As String
        Return TextEncoding.GetString(Blob, 44268, 34)
    End Function

    ''' <summary>
    ''' Reads 44712 to 44752.
    ''' </summary>
    Friend Shared Function DecodeAt44712Len40() As String
        Return TextEncoding.GetString(Blob, 44712, 40)
    End Function

    ''' <summary>
    ''' 44902 + 32 = 44934, which is the start of DecodeAt44934Len42.
    ''' </summary>
    Friend Shared Function DecodeAt44902Len32() As String
        Return TextEncoding.GetString(Blob, 44902, 32)
    End Function

    Friend Shared Function DecodeAt44934Len42() As String
        Return TextEncoding.GetString(Blob, 44934, 42)
    End Function

    ''' <summary>
    ''' Reads 45514 to 45544.
    ''' </summary>
    Friend Shared Function DecodeAt45514Len30() As String
        Return TextEncoding.GetString(Blob, 45514, 30)
    End Function

    ''' <summary>
    ''' Reads 46022 to 46060.
    ''' </summary>
    Friend Shared Function DecodeAt46022Len38() As String
        Return TextEncoding.GetString(Blob, 46022, 38)
    End Function

    ''' <summary>
    ''' Reads 46068 to 46074.
    ''' </summary>
    Friend Shared Function DecodeAt46068Len6() As String
        Return TextEncoding.GetString(Blob, 46068, 6)
    End Function

    ''' <summary>
    ''' Reads 46272 to 46376.
    ''' </summary>
    Friend Shared Function DecodeAt46272Len104() As String
        Return TextEncoding.GetString(Blob, 46272, 104)
    End Function

    ''' <summary>
    ''' Reads 46400 to 46476.
    ''' </summary>
    Friend Shared Function DecodeAt46400Len76() As String
        Return TextEncoding.GetString(Blob, 46400, 76)
    End Function

    ''' <summary>
    ''' Reads 46536 to 46622.
    ''' </summary>
    Friend Shared Function DecodeAt46536Len86() As String
        Return TextEncoding.GetString(Blob, 46536, 86)
    End Function

    ''' <summary>
    ''' Reads 47092 to 47122.
    ''' </summary>
    Friend Shared Function DecodeAt47092Len30() As String
        Return TextEncoding.GetString(Blob, 47092, 30)
    End Function

    ''' <summary>
    ''' 47180 + 200 = 47380, the highest end of any slice. A Blob with fewer than 47380 entries
    ''' leaves this slice out of range.
    ''' </summary>
    Friend Shared Function DecodeAt47180Len200() As String
        Return TextEncoding.GetString(Blob, 47180, 200)
    End Function

    ''' <summary>
    ''' A name that gives no slice: its place in Blob is not known, so it returns Nothing.
    ''' </summary>
    Friend Shared Function AddressMarker() As String
        ' Returns Nothing on every call without touching Blob or TextEncoding, so unlike the
        ' Decode members it cannot fail. The caller gets a null String, not an empty one.
        Return Nothing
    End Function

    ''' <summary>
    ''' In Visual Basic a null String still equals "" under =, and &amp; treats it as empty, so
    ''' CheckNameText() &amp; "x" gives "x". Member calls on it, such as .Length or .Trim(), throw
    ''' NullReferenceException instead.
    ''' </summary>
    Friend Shared Function CheckNameText() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.IsNullOrEmpty and Len both treat this result as empty, and Len gives 0. Only an Is
    ''' Nothing test tells it apart from "".
    ''' </summary>
    Friend Shared Function CodeCharZero() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Because the result never changes, every call gives Nothing and two calls compare equal under
    ''' =.
    ''' </summary>
    Friend Shared Function CurrentDateText() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' ResourceManager.GetString throws ArgumentNullException when the name is Nothing, which is
    ''' the value this member yields.
    ''' </summary>
    Friend Shared Function DefaultResourceName() As String
        Return Nothing
    End Function

    Friend Shared Function DefaultRootDsePath() As String
        Return Nothing
    End Function

    Friend Shared Function DescriptionSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function DiffOrderFuture() As String
        Return Nothing
    End Function

    Friend Shared Function DiffOrderPast() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' As a search argument the result matters: String.IndexOf, Contains and Replace throw
    ''' ArgumentNullException when the text to find is Nothing.
    ''' </summary>
    Friend Shared Function DotSeparator() As String
        Return Nothing
    End Function

    Friend Shared Function EmailAddressPropertyText() As String
        Return Nothing
    End Function

    Friend Shared Function EndMarkerA() As String
        Return Nothing
    End Function

    Friend Shared Function EndMarkerB() As String
        Return Nothing
    End Function

    Friend Shared Function EndMarkerC() As String
        Return Nothing
    End Function

    Friend Shared Function EnglishResourceBaseName() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.Join treats a Nothing separator as empty, so String.Join(FieldSeparator(), {"a",
    ''' "b"}) gives "ab".
    ''' </summary>
    Friend Shared Function FieldSeparator() As String
        Return Nothing
    End Function

    Friend Shared Function FilterClosingText() As String
        Return Nothing
    End Function

    Friend Shared Function FilterSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function FilterWithoutPredicateText() As String
        Return Nothing
    End Function

    Friend Shared Function FormFontName() As String
        Return Nothing
    End Function

    Friend Shared Function FormIconResourceKey() As String
        Return Nothing
    End Function

    Friend Shared Function GetDateDiffValuesFunctionName() As String
        Return Nothing
    End Function

    Friend Shared Function GetDateinCurrentCultureFormatFunctionName() As String
        Return Nothing
    End Function

    Friend Shared Function GetDefContextFunctionName() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' GetDefContextFunctionName() &amp; GetDefContextTitleSuffix() evaluates to "", because &amp;
    ''' folds each Nothing into an empty string.
    ''' </summary>
    Friend Shared Function GetDefContextTitleSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function GetLDAPFilterStringFunctionName() As String
        Return Nothing
    End Function

    Friend Shared Function GetLDAPFilterStringTitleSuffix() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' A lookup keyed by this result, as in a Dictionary, throws ArgumentNullException, since those
    ''' collections reject a null key.
    ''' </summary>
    Friend Shared Function IconResourceKey() As String
        Return Nothing
    End Function

    Friend Shared Function IsValidMailAddressFunctionName() As String
        Return Nothing
    End Function

    Friend Shared Function IsValidMailAddressTitleSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function IsValidMailIdFunctionName() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The ResourceManager constructor that takes a base name and an assembly throws
    ''' ArgumentNullException when the base name is Nothing.
    ''' </summary>
    Friend Shared Function JapaneseResourceBaseName() As String
        Return Nothing
    End Function

    Friend Shared Function JapaneseResourceName() As String
        Return Nothing
    End Function

    Friend Shared Function LabelSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function LicenseKeySourceName() As String
        Return Nothing
    End Function

    Friend Shared Function LicenseTextSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function LoadResourceNameDefault() As String
        Return Nothing
    End Function

    Friend Shared Function LoadResourceNameJapanese() As String
        Return Nothing
    End Function

    Friend Shared Function LoadSeparator() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The LoadText members are numbered with gaps, 002, 004, 005, 009 and so on up to 426. Every
    ''' one returns Nothing, so any two of them compare equal, and none equals a non-empty string.
    ''' </summary>
    Friend Shared Function LoadText002() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText004() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText005() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText009() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText010() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText011() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText013() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText014() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText015() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText016() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText024() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText028() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText029() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText030() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText031() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText034() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText038() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText040() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText042() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText044() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText045() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText046() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText047() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText048() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText049() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.Compare(LoadText050(), "") returns a negative number, because Nothing sorts before
    ''' every string, the empty one included.
    ''' </summary>
    Friend Shared Function LoadText050() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText051() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText052() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText053() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText054() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText055() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText056() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText057() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText058() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText059() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText060() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText061() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText062() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText063() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText064() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText065() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText066() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText067() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText068() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText069() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText070() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText071() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText072() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText073() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText074() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText075() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText076() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText077() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText078() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText079() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText080() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText081() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText082() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText083() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText084() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText085() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText086() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText087() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText088() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText089() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText090() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText091() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText092() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText093() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText094() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText095() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText096() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText097() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText098() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText099() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The numbering jumps from 099 to 104, from 104 to 121 and from 121 to 137. A member's number
    ''' says nothing about where it sits in Blob, since none of these read Blob.
    ''' </summary>
    Friend Shared Function LoadText104() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText121() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText137() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText138() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText139() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText140() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText141() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText142() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText143() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText144() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText145() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText146() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText147() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText148() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText149() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText150() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText151() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText152() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText153() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText154() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText155() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText156() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText157() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText158() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText159() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText160() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText161() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText162() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText163() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText164() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText165() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText166() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText167() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText168() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText169() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText170() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText171() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText172() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText173() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText174() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText175() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText176() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText177() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText178() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText179() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText180() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText181() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText182() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText183() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText184() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' StringBuilder.Append with this result adds no characters, so text built up in a builder is
    ''' unchanged by it.
    ''' </summary>
    Friend Shared Function LoadText185() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText186() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText187() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText188() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText189() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText190() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText191() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText192() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText193() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText194() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText195() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText196() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText197() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText198() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText199() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText200() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText201() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText202() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText203() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText204() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText205() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText206() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText207() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText208() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText209() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText210() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText211() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText212() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText213() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText214() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText215() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText216() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText217() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText218() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText219() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText220() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText221() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText222() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText223() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText224() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText225() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText226() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText227() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText228() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText229() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText230() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText231() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText232() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText233() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText234() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.Format("{0}", LoadText235()) gives "", and an interpolated string shows Nothing the
    ''' same way.
    ''' </summary>
    Friend Shared Function LoadText235() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText236() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText237() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText238() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText239() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText240() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText241() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText242() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText243() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText244() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText245() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText246() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText247() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText248() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText249() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText250() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText251() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText252() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText253() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText254() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText255() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText256() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText257() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText258() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText259() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText260() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText261() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText262() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText263() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText264() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText265() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText266() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText267() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText268() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText269() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText270() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText271() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText272() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText273() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText274() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText275() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText276() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText277() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText278() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText279() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText280() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText281() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText282() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText283() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText284() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The shared String.Equals(LoadText285(), LoadText286()) is True, while
    ''' LoadText285().Equals(...) throws NullReferenceException, because the instance call needs an
    ''' object.
    ''' </summary>
    Friend Shared Function LoadText285() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText286() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText287() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText288() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText289() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText290() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText291() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText292() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText293() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText294() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText295() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText296() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText297() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText298() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText299() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText300() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText301() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText302() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText303() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText304() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText305() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText306() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText307() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText308() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText309() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText310() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText311() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText312() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText313() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText314() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText315() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText316() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText317() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText318() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText319() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText320() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText321() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText322() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText323() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText324() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText325() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText326() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText327() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText328() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText329() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText330() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText331() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText332() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText333() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText334() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' A Select Case on this result takes a Case "" branch, because Select Case compares with =,
    ''' under which Nothing equals "".
    ''' </summary>
    Friend Shared Function LoadText335() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText336() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText337() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText338() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText339() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText340() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText341() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText342() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText343() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText344() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText345() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText346() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText347() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText348() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText349() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText350() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText351() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText352() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText353() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText354() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText355() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText356() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText357() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText358() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText359() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText360() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText361() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText362() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText363() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText364() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText365() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText366() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText367() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText368() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText369() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText370() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText371() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText372() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText373() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText374() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText375() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText376() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText377() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText378() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText379() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText380() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText381() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText382() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText383() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText384() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.Concat(LoadText385(), LoadText386()) gives "", and so does a longer chain of these
    ''' members joined with &amp;.
    ''' </summary>
    Friend Shared Function LoadText385() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText386() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText387() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText388() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText389() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText390() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText391() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText392() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText393() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText394() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText395() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText396() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText397() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText398() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText399() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText400() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText401() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText402() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText403() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText404() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText405() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText406() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText407() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText408() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText409() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText410() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText411() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText412() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText413() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText414() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText415() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText416() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText417() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText418() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText419() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText420() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText421() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText422() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText423() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText424() As String
        Return Nothing
    End Function

    Friend Shared Function LoadText425() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The last of the LoadText members. Like the rest, it returns Nothing and reads nothing from
    ''' Blob.
    ''' </summary>
    Friend Shared Function LoadText426() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.Join(LoadTitleSeparator(), parts) runs the parts together with nothing between them,
    ''' since a Nothing separator counts as empty.
    ''' </summary>
    Friend Shared Function LoadTitleSeparator() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' With String.Join, {"a", "b", "c"} joined on this result gives "abc".
    ''' </summary>
    Friend Shared Function LogColumnSeparator() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' LogHeaderOsLabel() &amp; value gives just value, with no label text before it.
    ''' </summary>
    Friend Shared Function LogHeaderOsLabel() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Repeating this result with &amp; any number of times still gives "".
    ''' </summary>
    Friend Shared Function LogHeaderRule() As String
        Return Nothing
    End Function

    Friend Shared Function LogHeaderUserLabel() As String
        Return Nothing
    End Function

    Friend Shared Function LogHeaderVersionLabel() As String
        Return Nothing
    End Function

    Friend Shared Function LogModuleName() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Regex.IsMatch(input, pattern) and the Regex constructor both throw ArgumentNullException
    ''' when the pattern is Nothing, which is what this member returns.
    ''' </summary>
    Friend Shared Function MailAddressPattern() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.Split, IndexOf and LastIndexOf are all affected by a Nothing argument: IndexOf and
    ''' LastIndexOf throw ArgumentNullException when the value to find is Nothing.
    ''' </summary>
    Friend Shared Function MailDomainSeparator() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.Contains(MailInvalidSequence()) throws ArgumentNullException rather than returning
    ''' False.
    ''' </summary>
    Friend Shared Function MailInvalidSequence() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' String.StartsWith and EndsWith throw ArgumentNullException when given Nothing, so a marker
    ''' test built on this result fails before it compares anything.
    ''' </summary>
    Friend Shared Function ModuleCloseTagEnd() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleEndMarker() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleSectionEndSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleSectionPrefix() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The Module members all return Nothing, so ModuleStartMarker() = ModuleEndMarker() is True
    ''' under =, even though the names differ.
    ''' </summary>
    Friend Shared Function ModuleSectionStartKey() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleSectionStartSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleStartMarker() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleStartMarkerText() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleTagEnd() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleTagOpen() As String
        Return Nothing
    End Function

    Friend Shared Function ModuleTagStart() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' OpenDirectoryEntryObjectFunctionName() &amp; OpenDirectoryEntryObjectTitleSuffix() gives "".
    ''' The same holds for the OpenDirectorySearcher pair below.
    ''' </summary>
    Friend Shared Function OpenDirectoryEntryObjectFunctionName() As String
        Return Nothing
    End Function

    Friend Shared Function OpenDirectoryEntryObjectTitleSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function OpenDirectorySearcherFunctionName() As String
        Return Nothing
    End Function

    Friend Shared Function OpenDirectorySearcherTitleSuffix() As String
        Return Nothing
    End Function

    Friend Shared Function ReadFromStringOption() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' RecipientClassA through RecipientClassE and the RecipientFilter members all return Nothing,
    ''' so any one of them compares equal to any other under =.
    ''' </summary>
    Friend Shared Function RecipientClassA() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientClassB() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientClassC() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientClassD() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientClassE() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientFilterA() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientFilterB() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientFilterC() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientFilterD() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' RecipientFilterDefault() gives the same Nothing as RecipientFilterA() to RecipientFilterE(),
    ''' so choosing between them changes no result.
    ''' </summary>
    Friend Shared Function RecipientFilterDefault() As String
        Return Nothing
    End Function

    Friend Shared Function RecipientFilterE() As String
        Return Nothing
    End Function

    Friend Shared Function RichTextFontName() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Separator, SpaceSeparator, TimeSeparator, TitleSeparator and WordSeparator all return
    ''' Nothing, so each joins parts with nothing between them under &amp; or String.Join.
    ''' </summary>
    Friend Shared Function Separator() As String
        Return Nothing
    End Function

    Friend Shared Function ServerRootDsePrefix() As String
        Return Nothing
    End Function

    Friend Shared Function SpaceSeparator() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' 12 &amp; TimeSeparator() &amp; 30 gives "1230": the Nothing in the middle contributes no
    ''' characters.
    ''' </summary>
    Friend Shared Function TimeSeparator() As String
        Return Nothing
    End Function

    Friend Shared Function TitleSeparator() As String
        Return Nothing
    End Function

    Friend Shared Function TodayText() As String
        Return Nothing
    End Function

    Friend Shared Function ToolStripName() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Integer.ToString(Nothing) falls back to the general format, so 7.ToString(TwoDigitFormat())
    ''' gives "7", not a padded value.
    ''' </summary>
    Friend Shared Function TwoDigitFormat() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Environment.GetEnvironmentVariable throws ArgumentNullException when the variable name is
    ''' Nothing, which is the value this member returns.
    ''' </summary>
    Friend Shared Function UserNameVariable() As String
        Return Nothing
    End Function

    Friend Shared Function WordSeparator() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' DateTime.ToString(Nothing) uses the current culture's general date and time pattern, so a
    ''' date formatted with this result carries the full date and time.
    ''' </summary>
    Friend Shared Function YearFormat() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing, the same as the named members above, so Έ() &amp; Ή() evaluates to "".
    ''' </summary>
    Friend Shared Function Έ() As String
        Return Nothing
    End Function

    Friend Shared Function Ή() As String
        Return Nothing
    End Function

    Friend Shared Function Ί() As String
        Return Nothing
    End Function

    Friend Shared Function Ό() As String
        Return Nothing
    End Function

    Friend Shared Function Ύ() As String
        Return Nothing
    End Function

    Friend Shared Function Γ() As String
        Return Nothing
    End Function

    Friend Shared Function ϋ() As String
        Return Nothing
    End Function

    Friend Shared Function ώ() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing. Ё() Is Nothing is True, and Len(Ё()) is 0.
    ''' </summary>
    Friend Shared Function Ё() As String
        Return Nothing
    End Function

    Friend Shared Function Ђ() As String
        Return Nothing
    End Function

    Friend Shared Function Ѓ() As String
        Return Nothing
    End Function

    Friend Shared Function Є() As String
        Return Nothing
    End Function

    Friend Shared Function Ѕ() As String
        Return Nothing
    End Function

    Friend Shared Function І() As String
        Return Nothing
    End Function

    Friend Shared Function Ї() As String
        Return Nothing
    End Function

    Friend Shared Function Ј() As String
        Return Nothing
    End Function

    Friend Shared Function Љ() As String
        Return Nothing
    End Function

    Friend Shared Function Њ() As String
        Return Nothing
    End Function

    Friend Shared Function Ћ() As String
        Return Nothing
    End Function

    Friend Shared Function Ќ() As String
        Return Nothing
    End Function

    Friend Shared Function Ў() As String
        Return Nothing
    End Function

    Friend Shared Function Џ() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing without reading Blob, so a call can never go out of range.
    ''' </summary>
    Friend Shared Function А() As String
        Return Nothing
    End Function

    Friend Shared Function Б() As String
        Return Nothing
    End Function

    Friend Shared Function В() As String
        Return Nothing
    End Function

    Friend Shared Function Г() As String
        Return Nothing
    End Function

    Friend Shared Function Д() As String
        Return Nothing
    End Function

    Friend Shared Function Е() As String
        Return Nothing
    End Function

    Friend Shared Function Ж() As String
        Return Nothing
    End Function

    Friend Shared Function З() As String
        Return Nothing
    End Function

    Friend Shared Function И() As String
        Return Nothing
    End Function

    Friend Shared Function Й() As String
        Return Nothing
    End Function

    Friend Shared Function К() As String
        Return Nothing
    End Function

    Friend Shared Function Л() As String
        Return Nothing
    End Function

    Friend Shared Function М() As String
        Return Nothing
    End Function

    Friend Shared Function Н() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing. О() = "" is True under Visual Basic string comparison.
    ''' </summary>
    Friend Shared Function О() As String
        Return Nothing
    End Function

    Friend Shared Function П() As String
        Return Nothing
    End Function

    Friend Shared Function Р() As String
        Return Nothing
    End Function

    Friend Shared Function С() As String
        Return Nothing
    End Function

    Friend Shared Function Т() As String
        Return Nothing
    End Function

    Friend Shared Function У() As String
        Return Nothing
    End Function

    Friend Shared Function Ф() As String
        Return Nothing
    End Function

    Friend Shared Function Ц() As String
        Return Nothing
    End Function

    Friend Shared Function Ч() As String
        Return Nothing
    End Function

    Friend Shared Function Ш() As String
        Return Nothing
    End Function

    Friend Shared Function Щ() As String
        Return Nothing
    End Function

    Friend Shared Function Ъ() As String
        Return Nothing
    End Function

    Friend Shared Function Ы() As String
        Return Nothing
    End Function

    Friend Shared Function Ь() As String
        Return Nothing
    End Function

    Friend Shared Function Э() As String
        Return Nothing
    End Function

    Friend Shared Function Ю() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The last member of the table. It returns Nothing like every other member that gives no
    ''' slice.
    ''' </summary>
    Friend Shared Function Я() As String
        Return Nothing
    End Function

#End Region

End Class
End Namespace
