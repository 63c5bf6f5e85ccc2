' Reads a daily weather CSV, computes reference evapotranspiration for each day, and condenses the
' record into weekly climatologies, rainfall deciles, frost onset and end probabilities and a
' minimum-temperature risk table, which it writes into a copy of an Excel template. Main drives
' the whole run. read_weather_dt fills meteo_dict, and Main copies each date into the year-by-day
' array meteo, calling ET0_PM_FAO, which in turn uses RS_EXTRA, declination, es and delta. The
' results are left in module-level arrays that copy_excel reads, so copy_excel only has meaningful
' data after the analysis part of Main has run. latitude_deg and altitude must be set before the
' first ET0_PM_FAO call.
Option Explicit On
Imports System
Imports System.IO
Imports Excel = Microsoft.Office.Interop.Excel

Module analyze_weather
    ''' <summary>
    ''' latitude_deg feeds the extraterrestrial radiation and selects the frost-season window, and
    ''' altitude sets the air pressure in ET0_PM_FAO.
    ''' </summary>
    Public latitude_deg, altitude As Single
    Public PI As Single = 3.1416
    ''' <summary>
    ''' frost_prob is indexed by (tmin band 1..3, onset = 1 or end = 2, class 1..10). rain_sorted is
    ''' scratch space for sorting one week's rain totals across years. zrisk is indexed by (row
    ''' 1..31 for -30..0 degrees, horizon 1..3 for 10, 20 and 30 years).
    ''' </summary>
    Public frost_prob(3, 20, 20) As Single, rain_sorted(100) As Single, zrisk(31, 3) As Single, zdoy(55) As Single
    ''' <summary>
    ''' et0_med and sd_et0 hold the mean and sample SD of weekly ET0 for weeks 1..52. date_start and
    ''' date_end come from the first and last data rows of the file.
    ''' </summary>
    Public et0_med(52) As Single, sd_et0(52) As Single, date_start, date_end, xdate As Date
    Public pre_week(52, 10) As Single, tem_med(52) As Single, sd_tem(52) As Single
    Public fecha(3, 2, 20) As String
    ''' <summary>
    ''' Days per month, indexed 1..12 with slot 0 unused. February is always 28, so leap years are
    ''' not reflected here.
    ''' </summary>
    Public ndm As Integer() = New Integer() {0, 31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31}
    ''' <summary>
    ''' One entry per date, each a Hashtable with keys solrad, tmax, tmin, rain, wind and vp.
    ''' </summary>
    Public meteo_dict As Dictionary(Of DateTime, System.Collections.Hashtable) = New Dictionary(Of DateTime, System.Collections.Hashtable)

    Sub Main()
        Dim jdoy1 As Single
        ' Third index slots of meteo: 1 wind, 4 solar radiation, 5 rain, 6 vapour pressure, 7
        ' tmax, 8 tmin, 10 ET0, 11 mean temperature. meteo_a holds the same slots 1..10 rearranged
        ' into seasons that run across the year boundary.
        Dim meteo(90, 366, 20) As Single, meteo_a(90, 366, 20) As Single
        Dim doy_frost(90) As Single, doy_warm(90) As Single
        Dim avg_first, avg_last, var_first, var_last, sd_first As Single
        Dim et0_week(90, 52) As Single, et0_sum(52) As Single, et0_sum2(52) As Single
        Dim sd_last, n_first, n_last As Single
        Dim prob_class(2, 10) As Single, doy_class(2, 10) As Single
        Dim xmed, xsd, doy_med_first, doy_med_last As Single
        Dim month_class(2, 10) As Single
        Dim min_med, min_sd As Single
        Dim risk(3) As Single
        Dim alfa_g, u_g As Single
        Dim day_class(2, 10) As Single
        Dim mes_first, mes_last As Single
        Dim tmin_band_low(3) As Single, tmin_band_high(3) As Single
        Dim sum_first, sum_last, sum2_first, sum2_last, xlow, xhigh, xstep, xstd, fdd, prob, sum_min, sum2_min As Single
        Dim minima(100) As Single
        Dim sumatot As Single
        Dim currentFolder, input_file, fecha_dat As String
        Dim file_workbook, all_file_str, station As String
        Dim int_end, int_ini, i_year, nlin, doy_ini, maxa, idx, jdoy0, doy_fin, iz, yr, n_years As Integer
        Dim it, nclass, doy_c, mes, dia_first, dia_last, ic, ndaypre_d As Integer
        Dim n_et0(52) As Integer
        Dim irow, im As Integer
        Dim ntemp_a(52) As Integer
        Dim tx, tn, delta_v_p, SD_M, ws, res, presum As Single
        Dim sumup_w(90, 52) As Single, sumup_m(90, 12) As Single
        Dim tsum As Single
        Dim tavav(52) As Single, tavavp(52) As Single
        Dim temp_a(100, 52) As Single

        currentFolder = CurDir()
        input_file = currentFolder & "\weather\" & Form1.ListBox7.SelectedItem
        file_workbook = currentFolder & "\other_files\graphs_climate.xlsx"
        tmin_band_low(1) = -90
        tmin_band_high(1) = 0
        tmin_band_low(2) = -90
        tmin_band_high(2) = -2
        tmin_band_low(3) = -90
        tmin_band_high(3) = -4
        all_file_str = File.ReadAllText(input_file)
        Dim tmax_l, tmin_l, solar_rad, precv_atm, vel_viento, eh As Single
        ' If the file ends with a newline, the last split element is empty, so lines(nlin - 1) is
        ' the last data row. lines(0) is the header.
        Dim lines() As String = all_file_str.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        nlin = lines.Length - 1
        fecha_dat = lines(1)
        Dim strings() As String = fecha_dat.Split(","c)
        date_start = CDate(strings(0))
        fecha_dat = lines(nlin - 1)
        Dim strings_end() As String = fecha_dat.Split(","c)
        date_end = CDate(strings_end(0))
        ' Parses the same file a second time into meteo_dict; the string array above only supplies
        ' the date range.
        read_weather_dt(input_file)
        latitude_deg = Form1.lati_nad.Value
        altitude = Form1.alti_nad.Value
        '
        int_ini = date_start.Year
        int_end = date_end.Year
        n_years = int_end - int_ini + 1
        xdate = date_start
        Do Until xdate > date_end
            nlin = nlin + 1
            i_year = xdate.Year
            jdoy1 = xdate.DayOfYear
            ' Every date from date_start to date_end must be a key in meteo_dict or the lookup
            ' throws. Values are stored as numbers read with Val.
            tmax_l = meteo_dict(xdate)("tmax")
            tmin_l = meteo_dict(xdate)("tmin")
            solar_rad = meteo_dict(xdate)("solrad")
            eh = meteo_dict(xdate)("vp")
            vel_viento = meteo_dict(xdate)("wind")
            precv_atm = meteo_dict(xdate)("rain")
            ' Year offset 1..n_years. meteo holds at most 90 years, and rain_sorted and minima at
            ' most 100.
            i_year = i_year - date_start.Year + 1
            meteo(i_year, jdoy1, 1) = vel_viento
            ws = meteo(i_year, jdoy1, 1)
            meteo(i_year, jdoy1, 4) = solar_rad
            SD_M = meteo(i_year, jdoy1, 4)
            meteo(i_year, jdoy1, 5) = precv_atm
            meteo(i_year, jdoy1, 6) = eh
            delta_v_p = eh
            meteo(i_year, jdoy1, 7) = tmax_l
            tx = meteo(i_year, jdoy1, 7)
            meteo(i_year, jdoy1, 8) = tmin_l
            tn = meteo(i_year, jdoy1, 8)
            ' The vapour pressure read from the file is passed as the actual vapour pressure e;
            ' the result comes back through res.
            Call ET0_PM_FAO(jdoy1, tx, tn, SD_M, ws, delta_v_p, res)
            meteo(i_year, jdoy1, 10) = res
            meteo(i_year, jdoy1, 11) = 0.5 * (tx + tn)
            xdate = xdate.AddDays(1)
        Loop

        ' Each year is cut into 52 blocks of 7 days starting at day 1, which covers days 1..364,
        ' so day 365 and 366 fall in no week. Rain is summed over all 7 days, but ET0 and
        ' temperature are averaged only over days whose ET0 is positive.
        For yr = int_ini To int_end
            i_year = yr - int_ini + 1
            jdoy1 = 0
            For ib As Integer = 1 To 52
                sumatot = 0
                presum = 0
                tsum = 0
                ndaypre_d = 0
                For ic = 1 To 7
                    jdoy1 = jdoy1 + 1
                    presum = presum + meteo(i_year, jdoy1, 5)
                    If meteo(i_year, jdoy1, 10) > 0 Then
                        sumatot = sumatot + meteo(i_year, jdoy1, 10)
                        tsum = tsum + meteo(i_year, jdoy1, 11)
                        ndaypre_d = ndaypre_d + 1
                    End If
                Next
                If ndaypre_d > 0 Then
                    et0_week(i_year, ib) = sumatot / ndaypre_d
                    temp_a(i_year, ib) = tsum / ndaypre_d
                End If
                sumup_w(i_year, ib) = presum
                ' These accumulators are cleared again for every year; they only need to be zero
                ' before the summing loops that follow.
                n_et0(ib) = 0
                ntemp_a(ib) = 0
                et0_sum(ib) = 0
                et0_sum2(ib) = 0
                tavav(ib) = 0
                tavavp(ib) = 0
            Next
        Next

        ' Average daily rain for each month, using the fixed month lengths in ndm. In leap years,
        ' every month after February therefore starts one day early.
        For yr = int_ini To int_end
            i_year = yr - int_ini + 1
            jdoy1 = 0
            For im = 1 To 12
                presum = 0
                For ic = 1 To ndm(im)
                    jdoy1 = jdoy1 + 1
                    presum = presum + meteo(i_year, jdoy1, 5)
                Next
                sumup_m(i_year, im) = presum / ndm(im)
            Next
        Next

        For yr = int_ini To int_end
            i_year = yr - int_ini + 1
            For ib As Integer = 1 To 52
                ' Weeks with no data keep a mean of exactly zero and are left out.
                If temp_a(i_year, ib) <> 0 Then
                    ntemp_a(ib) = ntemp_a(ib) + 1
                    tavav(ib) = tavav(ib) + temp_a(i_year, ib)
                    tavavp(ib) = tavavp(ib) + temp_a(i_year, ib) ^ 2
                End If
            Next
        Next

        For yr = int_ini To int_end
            i_year = yr - int_ini + 1
            For ib As Integer = 1 To 52
                If et0_week(i_year, ib) > 0 Then
                    n_et0(ib) = n_et0(ib) + 1
                    et0_sum(ib) = et0_sum(ib) + et0_week(i_year, ib)
                    et0_sum2(ib) = et0_sum2(ib) + et0_week(i_year, ib) ^ 2
                End If
            Next
        Next

        ' Mean and sample SD from running sums: SD = sqrt(sum2/n - mean^2) * sqrt(n/(n-1)). For
        ' weekly values 2 and 4, mean = 3, sum2/n = 10, the population variance is 1 and the SD is
        ' 1.414. Each week needs at least two contributing years.
        For ib As Integer = 1 To 52
            et0_med(ib) = et0_sum(ib) / n_et0(ib)
            sd_et0(ib) = Math.Sqrt(et0_sum2(ib) / n_et0(ib) - et0_med(ib) ^ 2) * Math.Sqrt(n_et0(ib) / (n_et0(ib) - 1))
            et0_sum(ib) = 0
            et0_sum2(ib) = 0
            tem_med(ib) = tavav(ib) / ntemp_a(ib)
            sd_tem(ib) = Math.Sqrt(tavavp(ib) / ntemp_a(ib) - tem_med(ib) ^ 2) * Math.Sqrt(ntemp_a(ib) / (ntemp_a(ib) - 1))
            et0_sum(ib) = 0
            et0_sum2(ib) = 0
        Next
        '
        '--calculo de lluvia caida en las 52 semanas ----
        '
        n_years = int_end - int_ini + 1
        For ib As Integer = 1 To 52
            For i_year = 1 To n_years
                rain_sorted(i_year) = sumup_w(i_year, ib)
            Next
            ' Sorts rain_sorted ascending in place between 1 and n_years. The array reference is
            ' shared, so the caller sees the new order.
            Selectionsort(rain_sorted, 1, n_years)
            For ic = 1 To 9
                ' Decile positions in the sorted rain totals. With 20 years, ic = 1..9 reads
                ' rain_sorted(2), rain_sorted(4) ... rain_sorted(18). With fewer than ten years the
                ' lowest deciles read rain_sorted(1).
                idx = Max(Int(ic / 10 * n_years), 1)
                pre_week(ib, ic) = rain_sorted(idx)
            Next
        Next

        ' The final year has no following year, so it starts no season.
        For yr = int_ini To int_end - 1
            i_year = yr - int_ini + 1
            ' The season runs from day 235 of one year to day 234 of the next. South of the
            ' equator both ends move back 180 days, to 55 and 54. For a northern non-leap year,
            ' days 235..365 become indices 1..131 and days 1..234 of the next year become
            ' 132..365.
            doy_ini = 235
            doy_fin = 234
            ' A year counts as leap when it divides by 4.
            If Int(yr / 4) = yr / 4 Then
                maxa = 366
            Else : maxa = 365
            End If
            If latitude_deg < 0 Then
                doy_ini = doy_ini - 180
                doy_fin = doy_fin - 180
            End If
            idx = 0
            For jdoy0 = doy_ini To maxa
                idx = idx + 1
                For im = 1 To 10
                    meteo_a(i_year, idx, im) = meteo(i_year, jdoy0, im)
                Next
            Next
            For jdoy0 = 1 To doy_fin
                idx = idx + 1
                For im = 1 To 10
                    meteo_a(i_year, idx, im) = meteo(i_year + 1, jdoy0, im)
                Next
            Next
        Next

        ' The three tmin bands share lower bound -90 and have upper bounds 0, -2 and -4.
        ' From here n_years counts the seasons, one fewer than the years.
        n_years = n_years - 1
        ' For each band and season, the forward scan finds the first index with tmin inside the
        ' band (onset) and the backward scan finds the last one (end). Zero means the band was
        ' never reached.
        For iz = 1 To 3
            For i_year = 1 To n_years
                yr = i_year + int_ini - 1
                doy_frost(i_year) = 0
                doy_warm(i_year) = 0
                If Int(yr / 4) = yr / 4 Then
                    maxa = 366
                Else : maxa = 365
                End If
                For idx = 1 To maxa
                    tn = meteo_a(i_year, idx, 8)
                    If tn >= tmin_band_low(iz) And tn <= tmin_band_high(iz) Then
                        doy_frost(i_year) = idx
                        Exit For
                    End If
                Next
                For idx = maxa To 1 Step -1
                    tn = meteo_a(i_year, idx, 8)
                    If tn > tmin_band_low(iz) And tn <= tmin_band_high(iz) Then
                        doy_warm(i_year) = idx
                        Exit For
                    End If
                Next
                ' minima starts at zero and only decreases, so it is never above 0. Repeating the
                ' scan for each band gives the same result each time.
                For idx = 1 To maxa
                    tn = meteo_a(i_year, idx, 8)
                    If tn < minima(i_year) Then minima(i_year) = tn
                Next
            Next
            n_first = 0
            n_last = 0
            sum_first = 0
            sum_last = 0
            sum2_first = 0
            sum2_last = 0
            sum_min = 0
            sum2_min = 0
            ' Onset and end statistics come only from seasons where frost occurred, so n_last
            ' always equals n_first. The season minima, by contrast, average over every season.
            For i_year = 1 To n_years
                If doy_frost(i_year) <> 0 Then
                    n_first = n_first + 1
                    sum_first = sum_first + doy_frost(i_year)
                    sum2_first = sum2_first + doy_frost(i_year) ^ 2
                    n_last = n_last + 1
                    sum_last = sum_last + doy_warm(i_year)
                    sum2_last = sum2_last + doy_warm(i_year) ^ 2
                End If
                sum_min = sum_min + minima(i_year)
                sum2_min = sum2_min + minima(i_year) ^ 2
            Next
            min_med = sum_min / n_years
            min_sd = Math.Sqrt(sum2_min / n_years - min_med ^ 2) * Math.Sqrt(n_years / (n_years - 1))
            ' Class tables need at least two frost seasons; otherwise everything in them is zero.
            If n_first > 1 Then
                avg_first = sum_first / n_first
                var_first = sum2_first / n_first - avg_first ^ 2
                sd_first = Math.Sqrt(var_first)
                avg_last = sum_last / n_last
                var_last = sum2_last / n_last - avg_last ^ 2
                sd_last = Math.Sqrt(var_last)
                nclass = 10
                For it = 1 To 2
                    If it = 1 Then
                        xmed = avg_first
                        xsd = sd_first
                    Else
                        xmed = avg_last
                        xsd = sd_last
                    End If
                    ' Ten classes span the mean ± 3 SD, each 0.6 SD wide. With a mean of 60 and an
                    ' SD of 10, xlow = 30 and xstep = 6, so the first midpoint is 33 and z = -2.7.
                    ' The idx guard drops an eleventh pass that single-precision stepping can
                    ' produce.
                    xlow = xmed - 3 * xsd
                    xhigh = xmed + 3 * xsd
                    xstep = (xhigh - xlow) / nclass
                    idx = 0
                    For xv As Single = xlow To xhigh Step xstep
                        idx = idx + 1
                        If Not (idx > nclass) Then
                            xstd = (xv + xstep / 2 - xmed) / xsd
                            ' fdd receives the standard normal cumulative probability at the class
                            ' midpoint.
                            normal_01(xstd, fdd)
                            ' Turns the season index back into a day of year, wrapping past 365:
                            ' index 1 is day doy_ini, the value left by the last season built above.
                            doy_c = Int(xv + xstep / 2 + doy_ini - 1)
                            If doy_c > 365 Then doy_c = doy_c - 365
                            doy_class(it, idx) = doy_c
                            jdoy1 = doy_c
                            ' diames writes the day of month into jdoy0 and the month into mes;
                            ' jdoy0 is reused here as an output.
                            diames(jdoy1, jdoy0, mes)
                            month_class(it, idx) = mes
                            day_class(it, idx) = jdoy0
                            If it = 1 Then
                                ' Onset uses the probability that frost has begun by the class
                                ' date, and end uses the probability that frost is still to come.
                                ' Both are scaled by the share of seasons with frost and expressed
                                ' in percent.
                                prob = fdd
                            Else
                                prob = 1 - fdd
                            End If
                            prob_class(it, idx) = prob * n_first / n_years * 100
                        End If
                    Next
                Next
                ' Converts the mean onset and end indices to days of year using a fixed offset of
                ' 233 and wraps past 365.
                doy_med_first = avg_first + 233
                If doy_med_first > 365 Then doy_med_first = doy_med_first - 365
                doy_med_last = avg_last + 233
                If doy_med_last > 365 Then doy_med_last = doy_med_last - 365
                jdoy1 = doy_med_first
                diames(jdoy1, jdoy0, mes)
                mes_first = mes
                dia_first = jdoy0
                jdoy1 = doy_med_last
                diames(jdoy1, jdoy0, mes)
                mes_last = mes
                dia_last = jdoy0
            Else
                doy_med_first = 0
                sd_first = 0
                doy_med_last = 0
                sd_last = 0
                For it = 1 To 2
                    For idx = 1 To 10
                        doy_class(it, idx) = 0
                        prob_class(it, idx) = 0
                    Next
                Next
            End If
            For idx = 1 To 10
                ' frost_prob(iz, 1, ·) holds onset and frost_prob(iz, 2, ·) end probabilities. Str
                ' writes the dates with a leading space for non-negative numbers.
                frost_prob(iz, 1, idx) = prob_class(1, idx)
                frost_prob(iz, 2, idx) = prob_class(2, idx)
                fecha(iz, 1, idx) = Str(day_class(1, idx)) & "/" & Str(month_class(1, idx))
                fecha(iz, 2, idx) = Str(day_class(2, idx)) & "/" & Str(month_class(2, idx))
            Next
        Next

        ' Scale alfa_g and location u_g are derived from the SD and mean of the season minima,
        ' which are identical for all three bands.
        alfa_g = min_sd / 1.283
        u_g = min_med + 0.577 * alfa_g
        irow = 0
        ' tn steps by 1 from -30 to 0, giving 31 rows. risk = 1 - F^n with F = exp(-exp((tn -
        ' u_g)/alfa_g)) and n = 10, 20 or 30. At tn = u_g, F = e^-1 ≈ 0.368, so for n = 10 the
        ' risk is about 0.99995.
        For tn = -30 To 0
            ic = 0
            irow = irow + 1
            For nyr As Integer = 10 To 30 Step 10
                ic = ic + 1
                risk(ic) = 1 - Math.Exp(-Math.Exp((tn - u_g) / alfa_g)) ^ nyr
                zrisk(irow, ic) = risk(ic)
            Next
        Next

        For iw As Integer = 1 To 52
            ' Mid-week day of year: week 1 gives 4 and week 52 gives 361.
            jdoy1 = 4 + (iw - 1) * 7
            zdoy(iw) = jdoy1
        Next

        station = Form1.ListBox7.SelectedItem
        ' Drops the last four characters of the file name, such as a three-letter extension with
        ' its dot.
        station = station.Substring(0, Len(station) - 4)
        file_workbook = CurDir() & "\weather_analysis\" & station & "_out.xlsx"
        ' AllDialogs shows the copy and overwrite dialogs. With DoNothing, a cancel raises no
        ' exception, and copy_excel still opens whatever is at the target path.
        My.Computer.FileSystem.CopyFile(CurDir() & "\other_files\graphs_climate.xlsx", file_workbook, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.DoNothing)
        copy_excel(file_workbook)
    End Sub

    ''' <summary>
    ''' Skips the header and reads one row per date: the date, then solrad, tmax, tmin, rain, wind
    ''' and vp in that order. Val turns non-numeric text into 0, and a repeated date makes
    ''' Dictionary.Add throw.
    ''' </summary>
    Sub read_weather_dt(ByRef input_file As String)
        Dim col_line() As String
        Dim num_elem(6) As Single
        Dim sline As String
        Dim s_date As Date
        Dim read_list As System.Collections.Hashtable()
        ' Slots 1..90000 are used, with t_cont starting at 1, so the file may hold at most 90000
        ' data rows.
        read_list = New System.Collections.Hashtable(90000) {}

        Dim meteoDict As Dictionary(Of DateTime, System.Collections.Hashtable) = New Dictionary(Of DateTime, System.Collections.Hashtable)
        Dim t_cont As Integer
        Dim readData As StreamReader = New StreamReader(input_file)
        Using readData
            sline = readData.ReadLine()
            sline = readData.ReadLine()
            Do While sline IsNot Nothing
                col_line = sline.Split(","c)
                t_cont += 1
                s_date = CDate(col_line(0))
                For nj As Integer = 1 To 6
                    num_elem(nj) = Val(col_line(nj))
                Next
                ' Each row gets its own Hashtable, which the dictionary shares with read_list.
                read_list(t_cont) = New System.Collections.Hashtable()
                read_list(t_cont).Add("solrad", num_elem(1))
                read_list(t_cont).Add("tmax", num_elem(2))
                read_list(t_cont).Add("tmin", num_elem(3))
                read_list(t_cont).Add("rain", num_elem(4))
                read_list(t_cont).Add("wind", num_elem(5))
                read_list(t_cont).Add("vp", num_elem(6))

                meteoDict.Add(s_date, read_list(t_cont))

                sline = readData.ReadLine()
            Loop
        End Using
        ' meteo_dict is replaced only after the whole file has been read.
        meteo_dict = meteoDict
    End Sub

    ''' <summary>
    ''' Opens the copied workbook in a new Excel instance and fills five named sheets from row 6
    ''' down, then saves, closes and quits. The sheet names must exist in the template.
    ''' </summary>
    Sub copy_excel(ByVal name_excel As String)
        Dim newbook As Excel.Workbook
        Dim Hoja1, Hoja2, Hoja3, Hoja4, Hoja5 As Excel.Worksheet
        Dim app_excel As Excel.Application = New Excel.Application
        Dim ii, ia, doy_mid_week As Integer

        newbook = app_excel.Workbooks.Open(name_excel)
        Hoja1 = newbook.Sheets("frostout")
        Hoja2 = newbook.Sheets("graf_tmin")
        Hoja3 = newbook.Sheets("graf_et0")
        Hoja4 = newbook.Sheets("graf_pre_week")
        Hoja5 = newbook.Sheets("graf_temperature")
        ii = 5
        ' frostout gets twelve columns: date/probability pairs for onset and end of band 1, then
        ' band 2, then band 3.
        For ia = 1 To 10
            ii = ii + 1
            Hoja1.Cells(ii, 1) = fecha(1, 1, ia)
            Hoja1.Cells(ii, 2) = frost_prob(1, 1, ia)
            Hoja1.Cells(ii, 3) = fecha(1, 2, ia)
            Hoja1.Cells(ii, 4) = frost_prob(1, 2, ia)
            Hoja1.Cells(ii, 5) = fecha(2, 1, ia)
            Hoja1.Cells(ii, 6) = frost_prob(2, 1, ia)
            Hoja1.Cells(ii, 7) = fecha(2, 2, ia)
            Hoja1.Cells(ii, 8) = frost_prob(2, 2, ia)
            Hoja1.Cells(ii, 9) = fecha(3, 1, ia)
            Hoja1.Cells(ii, 10) = frost_prob(3, 1, ia)
            Hoja1.Cells(ii, 11) = fecha(3, 2, ia)
            Hoja1.Cells(ii, 12) = frost_prob(3, 2, ia)
        Next
        ii = 5
        For ia = 1 To 31
            ii = ii + 1
            ' Column 1 recomputes the temperature of each zrisk row, -30 to 0.
            Hoja2.Cells(ii, 1) = -30 + ia - 1
            Hoja2.Cells(ii, 2) = zrisk(ia, 1)
            Hoja2.Cells(ii, 3) = zrisk(ia, 2)
            Hoja2.Cells(ii, 4) = zrisk(ia, 3)
        Next

        ii = 5
        For ia = 1 To 52
            ii = ii + 1
            doy_mid_week = 4 + (ia - 1) * 7
            Hoja3.Cells(ii, 1) = doy_mid_week
            Hoja3.Cells(ii, 2) = et0_med(ia)
            Hoja3.Cells(ii, 3) = sd_et0(ia)
        Next

        ii = 5
        For ia = 1 To 52
            ii = ii + 1
            doy_mid_week = 4 + (ia - 1) * 7
            Hoja4.Cells(ii, 1) = doy_mid_week
            Hoja4.Cells(ii, 2) = pre_week(ia, 1)
            Hoja4.Cells(ii, 3) = pre_week(ia, 2)
            Hoja4.Cells(ii, 4) = pre_week(ia, 3)
            Hoja4.Cells(ii, 5) = pre_week(ia, 4)
            Hoja4.Cells(ii, 6) = pre_week(ia, 5)
            Hoja4.Cells(ii, 7) = pre_week(ia, 6)
            Hoja4.Cells(ii, 8) = pre_week(ia, 7)
            Hoja4.Cells(ii, 9) = pre_week(ia, 8)
            Hoja4.Cells(ii, 10) = pre_week(ia, 9)
        Next

        ii = 5
        For ia = 1 To 52
            ii = ii + 1
            doy_mid_week = 4 + (ia - 1) * 7
            Hoja5.Cells(ii, 1) = doy_mid_week
            Hoja5.Cells(ii, 2) = tem_med(ia)
            Hoja5.Cells(ii, 3) = sd_tem(ia)
        Next

        newbook.Save()
        newbook.Close()
        app_excel.Quit()
    End Sub

    ''' <summary>
    ''' Returns in FDD the standard normal cumulative probability at XV. The polynomial in t times
    ''' the density gives the upper tail for |XV|. At XV = 0, t = 1, the coefficient sum 1.2533
    ''' times 0.3989 gives 0.5.
    ''' </summary>
    Sub normal_01(ByVal XV As Single, ByRef FDD As Single)
        Dim b1, b2, b3, b4, b5, p, t, C As Single
        b1 = 0.31938154
        b2 = -0.35656378
        b3 = 1.7814779
        b4 = -1.8212559
        b5 = 1.3302745
        p = 0.2316419
        t = 1 / (1 + p * Math.Abs(XV))
        C = 1 / Math.Sqrt(2 * 3.1416) * Math.Exp(-XV ^ 2 / 2)
        FDD = (b1 * t + b2 * t ^ 2 + b3 * t ^ 3 + b4 * t ^ 4 + b5 * t ^ 5) * C
        ' The two reflections leave FDD as the lower-tail value: for XV ≥ 0 only the last step
        ' applies, and for XV < 0 both apply and return the tail at |XV| unchanged.
        If XV < 0 Then FDD = 1 - FDD
        FDD = 1 - FDD
        Return
    End Sub

    ''' <summary>
    ''' Returns z whose upper-tail probability is qv, using a rational function of w =
    ''' sqrt(ln(1/q²)). qv = 0.5 gives about 0, and values above 0.5 mirror to negative z. qv must
    ''' lie strictly between 0 and 1.
    ''' </summary>
    Function invnormal(ByVal qv As Single)
        Dim c0, c1, c2, d1, d2, d3, xinv, w As Single
        c0 = 2.515517
        c1 = 0.802853
        c2 = 0.010328
        d1 = 1.432788
        d2 = 0.189269
        d3 = 0.001308
        If qv <= 0.5 Then w = Math.Sqrt(Math.Log(1 / qv ^ 2)) Else w = Math.Sqrt(Math.Log(1 / (1 - qv) ^ 2))
        xinv = w - (c0 + c1 * w + c2 * w ^ 2) / (1 + d1 * w + d2 * w ^ 2 + d3 * w ^ 3)
        If qv > 0.5 Then xinv = -xinv
        Return xinv
    End Function

    ''' <summary>
    ''' Walks the ndm month lengths until the counter reaches DOY. DOY 60 passes 31 + 28 days and
    ''' gives MES 3, DIA 1. DOY 0 is treated as 1. A DOY above 365 leaves both loops finished, with
    ''' MES 13.
    ''' </summary>
    Sub diames(ByVal DOY As Integer, ByRef DIA As Integer, ByRef MES As Integer)
        Dim icn, imes, idia As Integer
        If DOY = 0 Then DOY = 1
        icn = 0
        For imes = 1 To 12
            For idia = 1 To ndm(imes)
                icn = icn + 1
                If DOY = icn Then Exit For
            Next idia
            If DOY = icn Then Exit For
        Next imes
        MES = imes
        DIA = idia
    End Sub

    ''' <summary>
    ''' rs divided by the extraterrestrial radiation gives a clearness ratio. Its 0.25..0.75 range
    ''' is mapped linearly onto 0..1, clamped, and then compressed into 0.1..1 before it scales net
    ''' longwave loss. The combination of radiation and wind terms is divided by gam0, which falls
    ''' linearly with mean temperature.
    ''' </summary>
    Sub ET0_PM_FAO(ByVal DOY As Integer, ByVal tx As Single, ByVal tn As Single, ByVal rs As Single, ByVal u2 As Single,
               ByVal e As Single, ByRef et0_pm As Single)
        Dim Rso, Rnl, GAMMA, Scf, es_ea As Single
        Dim taver, Pz, gam0, Ea0, RN0 As Single
        Rso = rs / RS_EXTRA(latitude_deg, DOY)
        Scf = (Rso - 0.25) / 0.5
        Scf = Max(Scf, 0)
        Scf = Min(Scf, 1)
        taver = 0.5 * (tx + tn)
        es_ea = 0.5 * (es(tx) + es(tn)) - e
        gam0 = 2.5 - 0.002361 * taver
        ' Pressure falls linearly with altitude: 101.3 at 0 m and 89.8 at 1000 m.
        Pz = 101.3 - 0.0115 * altitude
        GAMMA = 0.000646 * (1 + 0.000946 * taver) * Pz
        Rnl = 0.00000000245 * ((273 + tx) ^ 4 + (273 + tn) ^ 4)
        Ea0 = 0.34 - 0.14 * (e ^ 0.5)
        Scf = 0.9 * Scf + 0.1
        RN0 = 0.77 * rs - Rnl * Ea0 * Scf
        et0_pm = (((delta(taver)) * RN0 + 0.5 * es_ea * u2) / (delta(taver) + GAMMA * (1 + 0.332 * u2))) / gam0
    End Sub

    ''' <summary>
    ''' Sums irradiance over 48 half-hour steps (j = 0.25..23.75). Each step uses the hour angle at
    ''' its end, and steps where the zenith angle is not positive are skipped. Irradiance × 1800 s
    ''' is summed and divided by 1e6.
    ''' </summary>
    Function RS_EXTRA(ByVal latitude_deg As Single, ByVal day As Integer) As Single
        Dim ta0, sigma, phi0, j, aw0, solar_h, sol_c, anguloc, irradiance, Rs_ex0 As Single
        Dim ang_pd0 As Single = 0.5
        sigma = declination(latitude_deg, day)
        phi0 = latitude_deg * PI / 180
        Rs_ex0 = 0
        sol_c = 360 * day * PI / (365 * 180)
        For j = ang_pd0 / 2 To 24 - ang_pd0 / 2 Step ang_pd0
            solar_h = (j + ang_pd0 / 2 - 12) * 15 * PI / 180
            aw0 = Math.Sin(phi0) * Math.Sin(sigma) + Math.Cos(phi0) * Math.Cos(sigma) * Math.Cos(solar_h)
            ' ta0 and aw0 are the sine and cosine of the zenith angle. When aw0 is negative the
            ' arctangent is negative and the step is skipped.
            ta0 = Math.Sqrt(1 - aw0 ^ 2)
            anguloc = Math.Atan(ta0 / aw0)
            If Not (anguloc <= 0) Then
                irradiance = 1370 * (1 + 0.033 * Math.Cos(sol_c)) * Math.Cos(anguloc)
                Rs_ex0 = Rs_ex0 + irradiance * 3600 * ang_pd0
            End If
        Next
        RS_EXTRA = Rs_ex0 / 1000000
    End Function

    ''' <summary>
    ''' Fourier series in the day angle 2π(day-1)/365, returned in radians for the sine and cosine
    ''' calls in RS_EXTRA.
    ''' </summary>
    Function declination(ByVal latitude_deg As Single, ByVal day As Integer) As Single
        Dim phi0, translation, sol_c, sol_c2, sol_c3 As Single
        phi0 = latitude_deg * PI / 180
        translation = 2 * PI * (day - 1) / 365
        sol_c = translation
        sol_c2 = 2 * translation
        sol_c3 = 3 * translation
        declination = 0.006918 - 0.399912 * Math.Cos(sol_c) + 0.070257 * Math.Sin(sol_c) - 0.006758 * Math.Cos(sol_c2) +
    0.000907 * Math.Sin(sol_c2) - 0.002697 * Math.Cos(sol_c3) + 0.00148 * Math.Sin(sol_c3)
    End Function

    ''' <summary>
    ''' Min and Max clamp the cloud factor in ET0_PM_FAO, and Max keeps the decile index at 1 or
    ''' more.
    ''' </summary>
    Function Min(ByVal ZZ1 As Single, ByVal ZZ2 As Single) As Single
        If ZZ1 < ZZ2 Then Min = ZZ1 Else Min = ZZ2
    End Function

    Function Max(ByVal ZZ1 As Single, ByVal ZZ2 As Single) As Single
        If ZZ1 < ZZ2 Then Max = ZZ2 Else Max = ZZ1
    End Function

    ''' <summary>
    ''' Polynomial in degrees Celsius. At 0 °C it gives 0.6174, and at 20 °C (617.4 + 844.4 + 670 +
    ''' 112.6 + 93.1) / 1000 = 2.338.
    ''' </summary>
    Function es(ByVal ta As Single) As Single
        Dim a0, a1, a2, a3, a4 As Single
        a0 = 617.4
        a1 = 42.22
        a2 = 1.675
        a3 = 0.01408
        a4 = 0.0005818
        ' o a0=61.4, a1=4.222, a2=1.675, a3=0.1408, a4=0.005818   mb or kPa
        es = (a0 + a1 * ta + a2 * ta ^ 2 + a3 * ta ^ 3 + a4 * ta ^ 4) / 1000
    End Function

    ''' <summary>
    ''' Term-by-term derivative of the es polynomial, so DA drops out. At 20 °C it gives (42.22 + 67
    ''' + 16.9 + 18.6) / 1000 ≈ 0.1447.
    ''' </summary>
    Function delta(ByVal ta As Single) As Single
        Dim DA, DB, DC, DD, DE As Single
        DA = 617.4
        DB = 42.22
        DC = 1.675
        DD = 0.01408
        DE = 0.0005818
        delta = (DB + 2 * DC * ta + 3 * DD * ta ^ 2 + 4 * DE * ta ^ 3) / 1000
    End Function

    ''' <summary>
    ''' Selection sort over positions MIN..max inclusive. Each pass swaps the smallest remaining
    ''' value into position i, so [3, 1, 2] becomes [1, 3, 2] and then [1, 2, 3]. If max ≤ MIN
    ''' nothing changes.
    ''' </summary>
    Sub Selectionsort(ByVal list As Single(), ByVal MIN As Integer, ByVal max As Integer)
        ' Loop positions in the list.
        Dim x As Single
        Dim indexOfNextSmallest As Integer
        For i As Integer = MIN To max - 1
            ' Find the position of the next smallest number.
            x = list(i)
            indexOfNextSmallest = i
            For j As Integer = i + 1 To max
                If list(j) < x Then
                    x = list(j)
                    indexOfNextSmallest = j
                End If
            Next
            ' Exchange.
            list(indexOfNextSmallest) = list(i)
            list(i) = x
        Next
        Return
    End Sub

End Module
