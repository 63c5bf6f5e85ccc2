' Turns the current day's weather record into per-period radiation, air temperature, wind and
' daytime vapour pressure deficit. It also runs the fine-root and soil-water side of the tree
' model: rooting depth and root growth, yearly cohort shifts, daily root senescence, mean soil
' water potential and root water uptake. Small math helpers and a temperature response for
' radiation use efficiency sit alongside. All routines share module state: period arrays such as
' tair_h and rs_h, layer-by-zone arrays such as swc, rlv, wfroots and grofr, and the dates xdate
' and date_end. The root routines chain through that state: senes derives senescence_fr from
' grofra, update_year_growth fills grofra from the grofr that growth_fine_roots accumulates, and
' growth_fine_roots builds rlv, which mean_soil_water_potential and root_water_uptake then read.
Option Explicit On

Partial Module Module1


    ' calcula los valores horarios de radiacion, temperatura del aire, viento y vpd diurno
    Sub w_hour()
        ' Splits the day into n_period_day equal periods. For each period it computes direct and
        ' diffuse PAR and NIR from the solar zenith at the period midpoint, and air temperature
        ' from a three-part curve. A second pass derives wind from that temperature and averages
        ' the vapour pressure deficit over sunlit periods into vpd_dayt. It reads yesterday's,
        ' today's and tomorrow's tmin and tmax from meteo_dict.
        Dim ipsenos, iplunch, ihora, count_es_h As Integer
        Dim delta_es As Single
        Dim coef_a, coef_b, coef_d, Tcoef_u As Single
        Dim doy_frac, latsr, tetha_m, t1, coss, sinh As Single
        Dim u2_day As Single

        latsr = latitude_deg * pi / 180

        ' calcul dayl
        dayl = daylength(latitude_deg, doy)

        ' calcul Hextraterr y Hcabeza
        Dim radn_extra, cosinusz, retraso_tmax, hora_senos, hora_lunch As Single
        ' The rs_extra result is scaled by 1,000,000 before radiacion receives it, together with
        ' the daily cosine integral from int_cos_tet.
        radn_extra = rs_extra(latitude_deg, doy) * 1000000

        ' calcul int_cos_tet
        cosinusz = int_cos_tet(latitude_deg, doy)

        Dim tmorrow As Date
        Dim tyest As Date
        tmorrow = xdate.AddDays(1)
        ' On date_end, the next day's tmin is read from the same date, so the lookup stays on a
        ' date inside the run.
        If xdate = date_end Then tmorrow = xdate
        tyest = xdate.AddDays(-1)

        Dim dub, dubd, dubdd As Double

        ' dub, dubd and dubdd combine day length and night length and enter only the cubic
        ' coefficient coef_c; with dayl = 12 h, dub = 12 + 2*sqrt(12)*sqrt(12) = 36.
        dub = dayl + 2 * Math.Sqrt(dayl) * Math.Sqrt(24 - dayl)             ' (dl + 2*dl^.5*(24-dl)^.5)
        dubd = dayl ^ 2 + 4 * dayl * Math.Sqrt(dayl) * Math.Sqrt(24 - dayl) ' (dl^2 + 4*dl*dl^.5*(24-dl)^.5)
        dubdd = dayl ^ 3 + 6 * dayl ^ 2 * Math.Sqrt(dayl) * Math.Sqrt(24 - dayl) ' (dl^3 + 6*dl^2*dl^.5*(24-dl)^.5)

        ' retraso de la Tmax respecto al mediodia (horas)
        retraso_tmax = 2.5
        ' horas de salida y puesta del sol
        hora_senos = 12 - dayl / 2
        hora_lunch = 12 + dayl / 2

        ipsenos = Int(hora_senos * n_period_day / 24)
        iplunch = Int(hora_lunch * n_period_day / 24)

        ' calcula coeficientes Tmin
        Dim ddtmax_tmin_A, deltatmin, diafract, coef_c, deltaT_night, deltaT_Tmax22 As Double
        ddtmax_tmin_A = meteo_dict(xdate).Item("tmax") - meteo_dict(tmorrow).Item("tmin")
        deltatmin = meteo_dict(xdate).Item("tmax") - meteo_dict(xdate).Item("tmin")
        ' diafract is the time from sunrise to the temperature peak: half the day length plus the
        ' 2.5 h lag. For a 12 h day that is 8.5 h, so Tmax falls at 14:30.
        diafract = dayl / 2 + retraso_tmax

        coef_c = (deltatmin * (dubd - 2 * dub) / diafract ^ 2 - ddtmax_tmin_A) / (3 * dub * diafract ^ 2 + 2 * diafract * (dubd - 4 * dub) - dubdd)
        ' This line and the next make the daytime cubic reach exactly tmax - tmin above tmin at x
        ' = diafract, with zero slope there. coef_a = 2*D*coef_b + 3*D^2*coef_c sets the
        ' derivative to zero, and coef_b then fixes the height.
        coef_b = (deltatmin - 2 * diafract ^ 3 * coef_c) / diafract ^ 2
        coef_a = (2 * diafract * coef_b + 3 * diafract ^ 2 * coef_c)
        ' coef_d and Tcoef_u are the cubic evaluated at sunset (x = dayl), starting from
        ' yesterday's and today's tmin respectively; they are the temperatures from which
        ' yesterday's and today's nights start to cool.
        coef_d = meteo_dict(tyest).Item("tmin") + coef_a * dayl - coef_b * dayl ^ 2 - coef_c * dayl ^ 3
        Tcoef_u = meteo_dict(xdate).Item("tmin") + coef_a * dayl - coef_b * dayl ^ 2 - coef_c * dayl ^ 3
        ' The night slopes make the square-root decay land on the next minimum after the full
        ' night length of 24 - dayl hours. Yesterday's sunset value falls to today's tmin, and
        ' today's sunset value falls to tomorrow's tmin.
        deltaT_night = (coef_d - meteo_dict(xdate).Item("tmin")) / Math.Sqrt(24 - dayl)
        deltaT_Tmax22 = (Tcoef_u - meteo_dict(tmorrow).Item("tmin")) / Math.Sqrt(24 - dayl)

        ' calcula cada hora
        For ihora = 1 To n_period_day
            ' periodo de hora en doy_frac
            doy_frac = (ihora - 0.5) / n_period_day * 24

            ' angulo t en rad
            t1 = (doy_frac - 12) * 15 * pi / 180

            ' radiacion dir y dif con Cos theta
            sinh = Math.Sin(latsr) * Math.Sin(decr) + Math.Cos(latsr) * Math.Cos(decr) * Math.Cos(t1)
            ' sinh is the sine of the solar elevation. With the sun above the horizon, tetha_m is
            ' the zenith angle atan(cos/sin). Otherwise it is set to pi/2, so the test below skips
            ' radiacion.
            If sinh > 0 Then
                coss = Math.Sqrt(1 - sinh ^ 2)
                tetha_m = Math.Atan(coss / sinh)
            Else
                tetha_m = pi / 2
            End If

            ' The four components are reset every period because radiacion runs only in daylight;
            ' night periods therefore store zeros and rs_h is 0.
            Dim parhr_dr, parhr_df, nirhr_dr, nirhr_df As Single
            parhr_dr = 0
            parhr_df = 0
            nirhr_dr = 0
            nirhr_df = 0

            If tetha_m < pi / 2 Then

                radiacion(tetha_m, radn_extra, cosinusz, parhr_dr, parhr_df, nirhr_dr, nirhr_df)

            End If
            pardr_h(ihora) = parhr_dr
            pardf_h(ihora) = parhr_df
            nirdr_h(ihora) = nirhr_dr
            nirdf_h(ihora) = nirhr_df
            rs_h(ihora) = parhr_dr + parhr_df + nirhr_dr + nirhr_df

            ' cálculo de Tair horaria
            If doy_frac < hora_senos Then
                ' Before sunrise, the time since yesterday's sunset is doy_frac + 24 - hora_lunch.
                ' At sunrise this equals 24 - dayl, so the curve meets today's tmin and joins the
                ' daytime branch without a jump.
                tair = coef_d - deltaT_night * Math.Sqrt(doy_frac + 24 - hora_lunch)
            ElseIf doy_frac < hora_lunch Then
                ' Daytime cubic in hours since sunrise, starting from today's tmin and peaking at
                ' diafract.
                tair = meteo_dict(xdate).Item("tmin") + coef_a * (doy_frac - hora_senos) - coef_b * (doy_frac - hora_senos) ^ 2 - coef_c * (doy_frac - hora_senos) ^ 3
            Else
                ' After sunset the temperature decays from Tcoef_u, which equals the daytime cubic
                ' at sunset; the decay is scaled to reach tomorrow's tmin after 24 - dayl hours.
                tair = Tcoef_u - deltaT_Tmax22 * Math.Sqrt(doy_frac - hora_lunch)
            End If
            tair_h(ihora) = tair
        Next

        Dim delta_t_wind, u2m_a, deltaU2_b, deltaU2_c, deltau2_hora As Single

        delta_t_wind = meteo_dict(xdate).Item("tmax") - meteo_dict(xdate).Item("tmin")
        u2m_a = wind_medio
        ' Wind is interpolated between deltaU2_b at today's tmin and deltaU2_c at today's tmax.
        ' For wind_medio = 2 and dayl = 12 the divisor is 1.5, giving a range of about 1.71 to
        ' 3.43.
        deltaU2_b = u2m_a * (0.5 + pi / 4) / (1 + dayl / 24)
        deltaU2_c = (1 + pi / 2) * u2m_a / (1 + dayl / 24)
        deltau2_hora = deltaU2_c - deltaU2_b

        Dim Tpen2 As Single
        delta_es = 0

        For ihora = 1 To n_period_day
            ' cálculo de u2
            Tpen2 = (tair_h(ihora) - meteo_dict(xdate).Item("tmin")) / (delta_t_wind)
            u2_h(ihora) = deltaU2_b + Tpen2 * deltau2_hora
            u2_day = u2_day + u2_h(ihora) / n_period_day
            ' Actual vapour pressure is the same daily mean, emedio, in every period.
            e_h(ihora) = emedio

            ' calculo de vpd diurno solo con valores de rs mayor que 10
            If rs_h(ihora) > 10 Then
                ' Only periods whose total radiation exceeds 10 count, so vpd_dayt is the mean of
                ' es(tair) - emedio over daylight periods; e.g. with 12 qualifying periods the
                ' summed deficit is divided by 12.
                delta_es = delta_es + es(tair_h(ihora)) - e_h(ihora)
                count_es_h = count_es_h + 1
            End If
        Next

        vpd_dayt = delta_es / count_es_h

    End Sub
    ' calcula los valores horarios con un perfil de temperatura de segundo orden
    Sub w_hour_2nd_order()

        ' Produces the same outputs as w_hour, but the daytime temperature is a parabola and each
        ' night decays by a square-root fraction of a fixed amplitude. Radiation, wind and vapour
        ' pressure deficit follow the same steps as in w_hour.
        Dim ipsenos, iplunch, ihora, count_es_h As Integer
        Dim delta_es As Single
        Dim doy_frac, latsr, tetha_m, t1, coss, sinh As Single
        Dim retraso_tmax, hora_senos, hora_lunch As Single
        Dim deltaT_Max20, deltaT_yday20 As Single
        Dim u2_day As Single

        latsr = latitude_deg * pi / 180

        ' calcul dayl
        dayl = daylength(latitude_deg, doy)

        ' calcul Hextraterr y Hcabeza
        Dim radn_extra, cosinusz As Single
        radn_extra = rs_extra(latitude_deg, doy) * 1000000
        cosinusz = int_cos_tet(latitude_deg, doy)

        Dim tmorrow As Date
        Dim tyest As Date
        tmorrow = xdate.AddDays(1)
        If xdate = date_end Then tmorrow = xdate
        tyest = xdate.AddDays(-1)

        Dim coef_a, coef_b, coef_c As Single

        ' retraso de la Tmax respecto al mediodia (horas)
        retraso_tmax = 2.5
        ' horas de salida y puesta del sol
        hora_senos = 12 - dayl / 2
        hora_lunch = 12 + dayl / 2

        ipsenos = Int(hora_senos * n_period_day / 24)
        iplunch = Int(hora_lunch * n_period_day / 24)

        Dim ddtmax_tmin_Tyest, ddtmax_tmin_today As Single
        ddtmax_tmin_Tyest = meteo_dict(tyest).Item("tmax") - meteo_dict(tyest).Item("tmin")
        ddtmax_tmin_today = meteo_dict(xdate).Item("tmax") - meteo_dict(xdate).Item("tmin")

        ' calcula coeficientes Tmin
        coef_b = 4 * ddtmax_tmin_Tyest / (dayl + 2 * retraso_tmax)
        coef_c = 4 * ddtmax_tmin_Tyest / (dayl + 2 * retraso_tmax) ^ 2

        deltaT_yday20 = meteo_dict(tyest).Item("tmin") + coef_b * dayl - coef_c * dayl ^ 2

        ' For today's range, coef_b and coef_c give a parabola whose vertex lies (dayl + 5)/2
        ' hours after sunrise, i.e. 2.5 h after noon, with a height there of exactly tmax - tmin.
        ' With dayl = 12 and a 10 degree range, coef_b = 40/17 ≈ 2.35 and coef_c = 40/289 ≈ 0.138.
        coef_b = 4 * ddtmax_tmin_today / (dayl + 2 * retraso_tmax)
        coef_c = 4 * ddtmax_tmin_today / (dayl + 2 * retraso_tmax) ^ 2

        deltaT_Max20 = meteo_dict(xdate).Item("tmin") + coef_b * dayl - coef_c * dayl ^ 2

        ' coef_a is the share of the day's range still above tmin at sunset: 4*dayl*(L - dayl)/L^2
        ' with L = dayl + 5. For dayl = 12 this is 240/289 ≈ 0.83.
        coef_a = 8 * dayl * retraso_tmax / (dayl + 2 * retraso_tmax) ^ 2

        ' calcula Tair en cada periodo
        For ihora = 1 To n_period_day

            ' periodo de hora en doy_frac
            doy_frac = (ihora - 0.5) / n_period_day * 24

            ' angulo t en rad
            t1 = (doy_frac - 12) * 15 * pi / 180

            ' radiacion dir y dif con Cos theta
            sinh = Math.Sin(latsr) * Math.Sin(decr) + Math.Cos(latsr) * Math.Cos(decr) * Math.Cos(t1)
            If sinh > 0 Then
                coss = Math.Sqrt(1 - sinh ^ 2)
                tetha_m = Math.Atan(coss / sinh)
            Else
                tetha_m = pi / 2
            End If

            Dim parhr_dr, parhr_df, nirhr_dr, nirhr_df As Single
            parhr_dr = 0
            parhr_df = 0
            nirhr_dr = 0
            nirhr_df = 0

            If tetha_m < pi / 2 Then

                radiacion(tetha_m, radn_extra, cosinusz, parhr_dr, parhr_df, nirhr_dr, nirhr_df)

            End If
            pardr_h(ihora) = parhr_dr
            pardf_h(ihora) = parhr_df
            nirdr_h(ihora) = nirhr_dr
            nirdf_h(ihora) = nirhr_df
            rs_h(ihora) = parhr_dr + parhr_df + nirhr_dr + nirhr_df

            ' estima Tair para cada hora
            If doy_frac < hora_senos Then
                ' The night before sunrise starts coef_a of the way from today's tmin up to
                ' yesterday's tmax. It drops with the square root of the elapsed night fraction
                ' and reaches today's tmin exactly at sunrise, when that fraction is 1.
                tair = meteo_dict(xdate).Item("tmin") + coef_a * (meteo_dict(tyest).Item("tmax") - meteo_dict(xdate).Item("tmin")) * (1 - Math.Sqrt((doy_frac + (24 - hora_lunch)) / (24 - dayl)))
            ElseIf doy_frac < hora_lunch Then
                tair = meteo_dict(xdate).Item("tmin") + coef_b * (doy_frac - hora_senos) - coef_c * (doy_frac - hora_senos) ^ 2
            Else
                ' After sunset the same shape is anchored on today's tmax and tomorrow's tmin, and
                ' is scaled to reach tomorrow's tmin after 24 - dayl hours.
                tair = meteo_dict(tmorrow).Item("tmin") + coef_a * (meteo_dict(xdate).Item("tmax") - meteo_dict(tmorrow).Item("tmin")) * (1 - Math.Sqrt((doy_frac - hora_lunch) / (24 - dayl)))
            End If
            tair_h(ihora) = tair

        Next

        Dim delta_t_wind, u2m_a, deltaU2_b, deltaU2_c, deltau2_hora As Single

        delta_t_wind = meteo_dict(xdate).Item("tmax") - meteo_dict(xdate).Item("tmin")
        u2m_a = wind_medio
        deltaU2_b = u2m_a * (0.5 + pi / 4) / (1 + dayl / 24)
        deltaU2_c = (1 + pi / 2) * u2m_a / (1 + dayl / 24)
        deltau2_hora = deltaU2_c - deltaU2_b

        Dim Tpen2 As Single
        delta_es = 0

        For ihora = 1 To n_period_day
            ' cálculo de u2
            Tpen2 = (tair_h(ihora) - meteo_dict(xdate).Item("tmin")) / (delta_t_wind)
            u2_h(ihora) = deltaU2_b + Tpen2 * deltau2_hora
            u2_day = u2_day + u2_h(ihora) / n_period_day

            e_h(ihora) = emedio

            ' calculo de vpd diurno solo con valores de rs mayor que 10
            If rs_h(ihora) > 10 Then
                delta_es = delta_es + es(tair_h(ihora)) - e_h(ihora)
                count_es_h = count_es_h + 1
            End If
        Next

        vpd_dayt = delta_es / count_es_h

    End Sub

    ''' <summary>
    ''' Distributes the day's fine-root growth gwroots over rooted layers and zones, in proportion
    ''' to layer thickness, zone area and a soil-water factor. It then updates root mass and root
    ''' length density rlv and tallies the totals. When no cell can take growth, gwroots goes to the
    ''' glucose reserve instead.
    ''' </summary>
    Sub growth_fine_roots()
        'routine to  calculate growth of fine roots
        ' it is assumed that growth and senescence have the same depth distribution in each zone

        Dim root_prof(30, 3), frac_roots(30), roots_growth_fact(30, 3) As Single
        Dim area_temp(3), acum_temp(3) As Single
        Dim soil_volume As Single
        Dim acum_soil, contrab As Single
        Dim i, j, number_layers As Integer

        soil_volume = 0.0
        acum_soil = 0.0
        number_layers = 0

        ' calcula valores de profundidad
        If root_depth < soil_depth Then calc_root_depth()

        ' Layers are taken from the top while the depth reached so far is still above root_depth,
        ' so the layer that crosses root_depth is included whole. E.g. 0.2-thick layers with
        ' root_depth 0.5 take three layers, whose fractions of 0.4 each sum to 1.2; the
        ' normalisation below removes this excess.
        For i = 1 To n_layer
            If acum_soil < root_depth Then
                acum_soil = acum_soil + dlayr(i)
                number_layers = number_layers + 1
                frac_roots(i) = dlayr(i)
            End If
        Next

        For i = 1 To number_layers
            frac_roots(i) = frac_roots(i) / root_depth
        Next

        contrab = 0
        For j = 1 To n_zones
            For i = 1 To number_layers
                ' Growth is reduced when relative available water (swc - ll)/(dul - ll) is under
                ' 0.25. The factor rises linearly from 0 at ll to 1 at a quarter of the range, so
                ' 0.1 gives 0.4; below ll it is clipped to 0.
                If ((swc(i, j) - ll(i)) / ((dul(i) - ll(i)))) < 0.25 Then
                    roots_growth_fact(i, j) = 4 * (swc(i, j) - ll(i)) / ((dul(i) - ll(i)))
                    roots_growth_fact(i, j) = max(0, roots_growth_fact(i, j))
                Else
                    roots_growth_fact(i, j) = 1
                End If
                root_prof(i, j) = frac_area(j) * roots_growth_fact(i, j) * frac_roots(i)
                contrab = contrab + root_prof(i, j)
            Next
        Next

        ' normaliza valores de root_prof
        For j = 1 To n_zones
            For i = 1 To number_layers
                ' After dividing by contrab, the root_prof shares over all zones and rooted layers
                ' sum to 1, so gwroots is fully allocated whenever any cell can grow.
                If contrab <> 0 Then
                    root_prof(i, j) = root_prof(i, j) / contrab
                Else
                    root_prof(i, j) = 0
                End If
            Next
        Next

        For j = 1 To n_zones
            area_temp(j) = 0
            acum_temp(j) = 0
        Next

        wfrootst = 0
        grofrt = 0

        Dim contrweigth As Single
        contrweigth = 0
        For j = 1 To n_zones
            For i = 1 To number_layers
                ' grofr accumulates this year's growth per cell until update_year_growth moves it
                ' to grofra.
                grofr(i, j) = grofr(i, j) + gwroots * root_prof(i, j)                     ' incrementa crecimiento con el dia anterior
                ' Root mass gains its share of growth and loses the senescence set by senes, and
                ' is never allowed below zero. rlv converts that mass to length per unit soil
                ' volume of the cell using specific_root_length.
                wfroots(i, j) = wfroots(i, j) + gwroots * root_prof(i, j) - senescence_fr(i, j)
                wfroots(i, j) = max(wfroots(i, j), 0)
                rlv(i, j) = wfroots(i, j) * specific_root_length / (frac_area(j) * dlayr(i))

                area_temp(j) = area_temp(j) + wfroots(i, j)
                acum_temp(j) = acum_temp(j) + gwroots * root_prof(i, j)
                contrweigth = contrweigth + root_prof(i, j)
            Next
            wfrootst = wfrootst + area_temp(j)
            grofrt = grofrt + acum_temp(j)
        Next
        ' pone ceros en las capas en donde no hay raices
        If number_layers < n_layer Then
            For j = 1 To n_zones
                For i = number_layers + 1 To n_layer
                    rlv(i, j) = 0
                Next
            Next
        End If
        sum_grofrt = sum_grofrt + grofrt
        ' When every cell is too dry, root_prof is all zero and no growth was placed above; the
        ' day's growth then goes to c_reserve_gluc, converted by ratio_dm_gl_fine_root.
        If contrab = 0 Then c_reserve_gluc = c_reserve_gluc + gwroots / ratio_dm_gl_fine_root

    End Sub
    ''' <summary>
    ''' Deepens the roots by thermal time above tbase_grass times root_depth_per_gdd, except in
    ''' stages up to 1 and in stage 5. The depth is capped at soil_depth.
    ''' </summary>
    Sub calc_root_depth()
        Dim dd_root_depth As Single
        If jstage <= 1 Or jstage = 5 Then
            dd_root_depth = 0
        Else
            dd_root_depth = thermal_time_day_x(tmax, tmin, tbase_grass) * root_depth_per_gdd
        End If
        root_depth = root_depth + dd_root_depth
        root_depth = min(root_depth, soil_depth)
    End Sub
    ''' <summary>
    ''' At year end, shifts each cohort array one slot toward older entries and clears slot 1 for
    ''' the new year, dropping the last slot's old value. The loops run downward so each value is
    ''' copied before it is overwritten; e.g. gro_croots(5) takes the old (4), down to gro_croots(2)
    ''' taking the old (1). The finished year's fine-root growth moves to grofra, and grofr restarts
    ''' at zero.
    ''' </summary>
    Sub update_year_growth()

        ' modifica datos de las variables de fruticulteura: al final de los 365 dias
        Dim j, i As Integer
        For j = nlss + 1 To 1 Step -1
            If j > 1 Then
                grolf(j) = grolf(j - 1)
            Else
                grolf(1) = 0.0
            End If
        Next
        For j = nlss + 1 To 1 Step -1
            If j > 1 Then
                actual_leaf_growth(j) = actual_leaf_growth(j - 1)
            Else
                actual_leaf_growth(1) = 0.0
            End If
        Next

        For j = nbs + 1 To 1 Step -1
            If j > 1 Then
                gro_stem(j) = gro_stem(j - 1)
            Else
                gro_stem(1) = 0.0
            End If
        Next
        For j = 5 To 1 Step -1
            If j > 1 Then
                gro_croots(j) = gro_croots(j - 1)
            Else
                gro_croots(1) = 0.0
            End If
        Next
        For j = 4 To 1 Step -1
            If j > 1 Then
                gro_branch(j) = gro_branch(j - 1)
            Else
                gro_branch(1) = 0.0
            End If
        Next
        For i = 1 To n_zones
            For j = 1 To n_layer
                grofra(j, i) = grofr(j, i)
                grofr(j, i) = 0.0
            Next
        Next
        grofrt = 0.0

    End Sub
    ''' <summary>
    ''' Spreads last year's fine-root growth (grofra, set by update_year_growth) evenly over 365
    ''' days as daily senescence per cell. growth_fine_roots subtracts this from wfroots, so over a
    ''' full year the loss equals that year's growth. senescence_fr_total sums all cells.
    ''' </summary>
    Sub senes()

        'call on each day of the year
        'calculates senescence and other turnover products

        Dim i, j As Integer
        Dim wfroots_0(3) As Single

        senescence_fr_total = 0

        For j = 1 To n_zones
            For i = 1 To n_layer
                senescence_fr(i, j) = grofra(i, j) / 365
                turnover_fr(i, j) = senescence_fr(i, j)
                wfroots_0(j) = wfroots_0(j) + turnover_fr(i, j)
            Next
            senescence_fr_total = senescence_fr_total + wfroots_0(j)
        Next

    End Sub  'senes

    ''' <summary>
    ''' Returns the smaller argument; with equal arguments both branches give the same value.
    ''' </summary>
    Function min(zz1 As Single, zz2 As Single) As Single
        ' returns  min of  x and y 
        If zz1 < zz2 Then
            min = zz1
        Else
            min = zz2
        End If
    End Function
    ''' <summary>
    ''' Returns the larger argument; the module uses it to clip values at zero, e.g. max(-0.3, 0) =
    ''' 0.
    ''' </summary>
    Function max(zz1 As Single, zz2 As Single) As Single
        ' returns  max of  x and y 
        If zz1 < zz2 Then
            max = zz2
        Else
            max = zz1
        End If
    End Function

    ''' <summary>
    ''' Arc cosine computed as pi/2 - atan(a/sqrt(1 - a^2)), since 2*atan(1) is pi/2. a = 1 is
    ''' handled first because the square root would be zero there.
    ''' </summary>
    Function arccos(ByVal a As Double) As Double
        On Error Resume Next
        If a = 1 Then
            arccos = 0
        Else
            arccos = Math.Atan(-a / Math.Sqrt(-a * a + 1)) + 2 * Math.Atan(1)
            On Error GoTo 0
        End If
    End Function
    ''' <summary>
    ''' Arc sine computed as atan(a/sqrt(1 - a^2)), with runtime errors suppressed while it runs.
    ''' </summary>
    Function arcsin(ByVal a As Double) As Double
        On Error Resume Next
        arcsin = Math.Atan(a / Math.Sqrt(-a * a + 1))
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Clamps fx to the range limit1..limit2. The upper test runs last, so it wins if limit1
    ''' exceeds limit2; e.g. limitar(5, 0, 3) = 3.
    ''' </summary>
    Function limitar(fx As Single, limit1 As Single, limit2 As Single) As Single
        ' function used as in Stella
        limitar = fx
        If fx < limit1 Then limitar = limit1
        If fx > limit2 Then limitar = limit2
    End Function
    ''' <summary>
    ''' Computes per-cell soil water potential and the soil-root, radial and dry-root resistances.
    ''' From these it derives the conductance-weighted mean soil water potential psi_soil_mean and
    ''' each cell's uptake share fraction_uptake. It also totals root length and the profile water
    ''' deficit, and calls rshoot.
    ''' </summary>
    Sub mean_soil_water_potential()

        ' calcula el potencial hidrico medio del suelo ponderado por las conductancias suelo-raiz
        ' y la fraccion de absorcion de cada capa y zona

        Dim i, j As Integer
        Dim psi_dul(30, 3), k_dul(30, 3), interface_factor_dul(30, 3), r_radial_ul(30, 3) As Single
        Dim root_diameter_cm, soil_water_profile_mean As Single
        Dim swc_soil_temp_1, swc_soil_temp_2, swc_soil_temp_3 As Single
        Dim tmed, lai_min, root_height, root_leaf, conduc_soil As Single
        Dim psi_soil_1, psi_soil_2, psi_soil_3 As Single
        Dim rsoil_root_1, rsoil_root_2, rsoil_root_3 As Single
        Dim root_density_1, root_density_2, root_density_3 As Single
        Dim psis_1, psis_2, psis_3 As Single
        Dim psi_soil_root_1, psi_soil_root_2, psi_soil_root_3 As Single
        Dim sum_psi_cond, sum_conduc As Single
        Dim upt_soil_root_1, upt_soil_root_2, upt_soil_root_3, upt_soil_mean, rsoil_root_mean As Single
        Dim swc_wp, swc_33, temp_root, kr_temp, root_length_cond, r_root_dry As Single
        Dim sum_r As Single
        Dim count_wet As Integer
        Dim r_soil_root_dry As Single = 477000
        Dim conductivity_root_instand As Single = 0.1
        Dim psi_air_soil_threshold As Single = -10000

        ' Half of root_diameter is used as the radius term in the soil-root resistance.
        root_diameter_cm = (root_diameter / 2)
        ' deficit de agua del perfil respecto a capacidad de campo en mm
        total_root_length = 0
        soil_water_profile_mean = 0
        For i = 1 To n_layer
            ' Both sums use zones 1 to 3 explicitly and weight each zone by frac_area.
            total_root_length = total_root_length + (frac_area(1) * rlv(i, 1) + frac_area(2) * rlv(i, 2) + frac_area(3) * rlv(i, 3)) * dlayr(i)
            swc_soil_temp_1 = dul(i) - swc(i, 1)
            swc_soil_temp_2 = dul(i) - swc(i, 2)
            swc_soil_temp_3 = dul(i) - swc(i, 3)
            soil_water_profile_mean = soil_water_profile_mean + (frac_area(1) * swc_soil_temp_1 + frac_area(2) * swc_soil_temp_2 + frac_area(3) * swc_soil_temp_3) * dlayr(i) * 1000
        Next
        tmed = 0.5 * (tmax + tmin)

        lai_min = lai * 0.00028            'LAI minimo
        ' When lai is 0, lai_min takes the floor 0.00028 and lai itself is set to 0.01, a change
        ' that other routines see after this call.
        If lai = 0 Then lai_min = 0.00028
        If lai = 0 Then lai = 0.01
        rshoot()
        root_height = 0.75 * h_plants
        root_leaf = k_root_leaf_specific * lai_min / root_height

        conduc_soil = 1 / root_leaf

        psi_soil_1 = 0
        psi_soil_2 = 0
        psi_soil_3 = 0
        rsoil_root_1 = 0
        rsoil_root_2 = 0
        rsoil_root_3 = 0
        root_density_1 = 0
        root_density_2 = 0
        root_density_3 = 0
        psis_1 = 0
        psis_2 = 0
        psis_3 = 0
        psi_soil_root_1 = 0
        psi_soil_root_2 = 0
        psi_soil_root_3 = 0
        ep_day_tuzet = 0
        sum_psi_cond = 0
        sum_conduc = 0
        upt_soil_root_1 = 0
        upt_soil_root_2 = 0
        upt_soil_root_3 = 0
        upt_soil_mean = 0
        rsoil_root_mean = 0
        count_wet = 0

        ' comprueba si hay capas por encima del punto de marchitez
        For i = 1 To n_layer
            ' Water content at a potential of -1500 (in the same units as psi_e), obtained by
            ' inverting the power-law retention curve.
            swc_wp = sat(i) * (-psi_e(i) / 1500) ^ (1 / b_soil(i))
            For j = 1 To n_zones
                If swc(i, j) > swc_wp Then count_wet = 1
            Next
        Next

        ' resistencias suelo-raiz y radiales de cada capa y zona
        For i = 1 To n_layer
            For j = 1 To n_zones
                If swc(i, j) > 0.01 Then
                    ' Potential follows psi_e*(swc/sat)^-b; contents at or below 0.01 use 0.01, so
                    ' the potential stays finite.
                    psi_soil(i, j) = psi_e(i) * (swc(i, j) / sat(i)) ^ (-b_soil(i))
                Else
                    psi_soil(i, j) = psi_e(i) * (0.01 / sat(i)) ^ (-b_soil(i))
                End If
                psi_dul(i, j) = psi_e(i) * (dul(i) / sat(i)) ^ (-b_soil(i))
                swc_wp = sat(i) * (-psi_e(i) / 1500) ^ (1 / b_soil(i))
                swc_33 = sat(i) * (-psi_e(i) / 33) ^ (1 / b_soil(i))
                ' Conductivity falls as a power of the potential ratio, with exponent 2 + 3/b.
                k(i, j) = ksat(i) * (psi_e(i) / psi_soil(i, j)) ^ (2 + 3 / b_soil(i))
                k_dul(i, j) = ksat(i) * (psi_e(i) / psi_dul(i, j)) ^ (2 + 3 / b_soil(i))
                ' Only rooted cells contribute resistances; cells without roots stay out of both
                ' sums.
                If rlv(i, j) <> 0 Then
                    r_soil_root(i, j) = -Math.Log(pi * rlv(i, j) * root_diameter_cm ^ 2) / (4 * pi * k(i, j) * rlv(i, j) * dlayr(i) * frac_area(j))
                    ' Below a third of ll, the interface factor is held at its value for ll/3.
                    If swc(i, j) < ll(i) / 3 Then
                        f_interface(i, j) = 1 + alfa_int * Math.Exp(-beta_int * (ll(i) / 3 / sat(i) - delta_int))
                    Else
                        f_interface(i, j) = 1 + alfa_int * Math.Exp(-beta_int * (swc(i, j) / sat(i) - delta_int))
                    End If
                    interface_factor_dul(i, j) = 1 + alfa_int * Math.Exp(-beta_int * (dul(i) / sat(i) - delta_int))
                    ' Root temperature for the radial resistance is the daily mean, floored at 10.
                    temp_root = max(tmed, 10)
                    kr_temp = rr_f_temp(temp_root)
                    r_radial(i, j) = kr_temp * f_interface(i, j) / (rlv(i, j) * dlayr(i) * frac_area(j))
                    r_radial_ul(i, j) = kr_temp * interface_factor_dul(i, j) / (rlv(i, j) * dlayr(i) * frac_area(j))
                    root_length_cond = rlv(i, j) * dlayr(i) * frac_area(j) / conductivity_root_instand
                    r_root_dry = r_soil_root_dry / (rlv(i, j) * dlayr(i) * frac_area(j))
                    ' Each rooted cell's conductance is 1 over its soil-root, radial and dry-root
                    ' resistances in series. The mean potential weights cell potentials by these
                    ' conductances; e.g. -100 with conductance 2 and -500 with conductance 1 give
                    ' -233.
                    sum_psi_cond = sum_psi_cond + psi_soil(i, j) / (r_soil_root(i, j) + r_radial(i, j) + r_root_dry)
                    sum_conduc = sum_conduc + 1 / (r_soil_root(i, j) + r_radial(i, j) + r_root_dry)
                    sum_r = sum_r + (r_soil_root(i, j) + r_radial(i, j) + r_root_dry)
                End If
            Next
        Next
        If sum_conduc <> 0 Then
            psi_soil_mean = sum_psi_cond / sum_conduc
        Else
            ' Without roots, the mean is set to -1500 and sum_conduc to a tiny positive value, so
            ' the division in fraction_uptake stays finite.
            psi_soil_mean = -1500
            sum_conduc = 1.0E-16
        End If

        ' fraccion de absorcion de cada capa y zona
        For i = 1 To n_layer
            For j = 1 To n_zones
                ' Each rooted cell's share of the total conductance, with its own dry-root
                ' resistance; the shares sum to 1, and cells without roots take none.
                If rlv(i, j) <> 0 Then
                    r_root_dry = r_soil_root_dry / (rlv(i, j) * dlayr(i) * frac_area(j))
                    fraction_uptake(i, j) = 1 / sum_conduc / (r_soil_root(i, j) + r_radial(i, j) + r_root_dry)
                Else
                    fraction_uptake(i, j) = 0
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Estimates each cell's potential root water uptake and scales all of it so the total does not
    ''' exceed ep_tree_max. It then removes the uptake from swc and sets the stress factors swdf1
    ''' and swdf2 and the actual transpiration ep_tree.
    ''' </summary>
    Sub root_water_uptake()
        ' calcula la absorcion de agua de las raices en cada capa y zona

        Dim i, j As Integer
        Dim cond, f As Double
        Dim rlv_0(20, 3) As Double
        Dim c_temp As Double
        Dim response_stress_anox As Double
        Dim total_upt, total_uptake_nz As Double
        Dim swc_temp, swc_today As Double

        response_stress_anox = 0
        total_upt = 0
        cond = 0.00132
        f = 7.01

        ' calculo del total de agua en el perfil  cm3 cm-3
        swc_temp = total_sw()

        For i = 1 To n_layer
            For j = 1 To n_zones
                rlv_0(i, j) = 0.0
            Next
        Next

        total_root_length = 0
        For i = 1 To n_layer
            total_root_length = total_root_length + (frac_area(1) * rlv(i, 1) + frac_area(2) * rlv(i, 2) + frac_area(3) * rlv(i, 3)) * dlayr(i)
        Next

        For i = 1 To n_layer
            For j = 1 To n_zones
                ' change parameters according to lls values
                response_stress_anox = 120 - 250 * ll(i)
                If ll(i) > 0.3 Then response_stress_anox = 45
                rlv_0(i, j) = 0
                ' Cells with almost no roots, or with water at or below ll, give no uptake.
                If (rlv(i, j) / 10000 <= 0.00001 Or swc(i, j) <= ll(i)) Then
                    rlv_0(i, j) = 0.0
                Else
                    c_temp = f - Math.Log(rlv(i, j) / 10000)
                    rlv_0(i, j) = cond * Math.Exp(min(response_stress_anox * (swc(i, j) - ll(i)), 40)) / c_temp
                    rlv_0(i, j) = 0.00267 * Math.Exp(min(62.0 * (swc(i, j) - ll(i)), 10)) / (6.68 - Math.Log(rlv(i, j) / 10000))
                    rlv_0(i, j) = min(rwumx, rlv_0(i, j))
                    rlv_0(i, j) = 100 * dlayr(i) * rlv(i, j) / 10000 * 10 * frac_area(j)
                End If
                total_upt = total_upt + rlv_0(i, j)
            Next
        Next
        Dim uptfac As Double
        ' If the potential total exceeds demand, every cell is scaled by the same factor so the
        ' sum equals ep_tree_max, and swdf1 is 1. Otherwise uptake stays as is and swdf1 is the
        ' supply/demand ratio; e.g. 3 against 4 gives 0.75 and ep_tree = 3.
        If total_upt > ep_tree_max Then
            uptfac = ep_tree_max / total_upt
            swdf1 = 1.0
        Else
            swdf1 = total_upt / ep_tree_max
            uptfac = 1.0
        End If

        ' reduce la absorcion a la transpiracion maxima
        For i = 1 To n_layer
            For j = 1 To n_zones
                rlv_0(i, j) = rlv_0(i, j) * uptfac
                total_uptake_nz = total_uptake_nz + rlv_0(i, j)
            Next
        Next


        ' Altera sw con la absorcion
        For i = 1 To n_layer
            For j = 1 To n_zones
                ' Dividing by dlayr*frac_area*1000 turns uptake back into a change of volumetric
                ' water content in that cell.
                swc(i, j) = swc(i, j) - rlv_0(i, j) / (dlayr(i) * frac_area(j) * 1000)
            Next
        Next
        If total_upt / ep_tree_max < 1.5 Then
            ' swdf2 is two thirds of the supply/demand ratio and reaches 1 at a ratio of 1.5; e.g.
            ' 1.2 gives 0.8.
            swdf2 = (0.66666666666666663 * total_upt / ep_tree_max)
        Else
            swdf2 = 1.0
        End If

        ep_tree = ep_tree_max * swdf1
        swc_today = total_sw()

    End Sub

    ''' <summary>
    ''' Temperature response of radiation use efficiency: a cubic with zeros at t01, t02 and a third
    ''' temperature, divided by its value at top so the result equals rue_glucose_max at top.
    ''' </summary>
    Function rue_glucose(tday) As Single
        ' respuesta de la eficiencia de uso de la radiacion a la temperatura

        Dim a, b, c, d As Single
        Dim temp, rue_rel As Single

        rue_glucose = (tday ^ 2 - (t01 + t02) * tday + t01 * t02) / (-(t01 + t02) ^ 2 / 4 + t01 * t02) * rue_glucose_max
        If (2 * top > (t01 + t02)) Then
            ' This third zero makes the cubic's slope vanish at top, so top is the peak. When top
            ' is not above the midpoint of t01 and t02, the zero is pushed to 1e6 and the curve
            ' becomes close to a parabola peaking midway.
            temp = (3 * top ^ 2 - 2 * top * (t01 + t02) + t01 * t02) / (2 * top - (t01 + t02))
        Else
            temp = 1000000.0
        End If

        ' a to d are the expanded coefficients of (T - t01)(T - t02)(T - temp).
        a = 1
        b = -(t01 + t02 + temp)
        c = temp * t01 + temp * t02 + t01 * t02
        d = -t01 * t02 * temp

        rue_rel = (a * tday ^ 3 + b * tday ^ 2 + c * tday + d) / (a * top ^ 3 + b * top ^ 2 + c * top + d)

        ' E.g. t01 = 0, t02 = 40 and top = 25 give temp = -12.5; at 20 degrees rue_rel =
        ' -13000/-14062.5 ≈ 0.92, while at 41 the ratio is negative and is set to 0.
        If rue_rel < 0 Then
            rue_rel = 0.0
        End If
        rue_glucose = rue_rel * rue_glucose_max

    End Function


End Module
