Imports System.IO

Partial Module Module1

    '0=post-harv. to sleeping; 1= dia-pausa to budswollen; 2=flowering; 3= fruit set


    Sub read_parameters_rwu()
        Dim myQuery As String()
        Dim i As Int32
        Dim record As String()
        Dim key As String
        Dim value As String

        ' The path is relative to the current directory, with one file per species. Each line must
        ' be "key,value": a line without a comma throws on record(1), and a repeated key, or a
        ' second call without clearing rwu_data, throws from Dictionary.Add. rwu_data must exist
        ' before this is called.
        myQuery = File.ReadAllLines("common_parameters\" + name_species + "\input_parameters_rwu.txt")

        For i = 0 To (myQuery.Length() - 1)
            record = myQuery(i).Split(",")
            key = Trim(record(0))
            value = Trim(record(1))
            rwu_data.Add(key, value)
        Next i

        ' Val reads the dot decimal whatever the culture. A missing key throws
        ' KeyNotFoundException.
        root_diameter = Val(rwu_data("root_diameter"))
        ratio_r_root_length = Val(rwu_data("ratio_r_root_length"))
        diamvessel = Val(rwu_data("diamvessel"))
        densvessel = Val(rwu_data("densvessel"))
        psi_tuzet = Val(rwu_data("psi_tuzet"))
        sf_tuzet = Val(rwu_data("sf_tuzet"))
        alfa_int = Val(rwu_data("alfa_int"))
        beta_int = Val(rwu_data("beta_int"))
        delta_int = Val(rwu_data("delta_int"))


    End Sub

    Sub rshoot()

        Dim viscosw As Single
        Dim densw As Single
        Dim rs As Single
        Dim rp As Single

        viscosw = 0.000000001
        densw = 1000.0

        ' The Hagen-Poiseuille conductance of one vessel scales with diameter^4 / 128, so doubling
        ' diamvessel multiplies it by 16.
        k_root_leaf_specific = pi * densw / 128 / viscosw * densvessel * diamvessel ^ 4 / 1000.0  'converto from [kg m s-1] to [m]

        'add conductance from petiole

        rs = 1 / k_root_leaf_specific

        ' Petiole resistance is set to 1.27 times the stem resistance, so the final conductance is
        ' the stem value divided by 2.27.
        rp = 1.27 * rs

        k_root_leaf_specific = (1 / (rs + rp)) 'units=m (of course, not so, but they are used in this way) 

    End Sub

    Public Function rr_f_temp(ByVal t As Single) As Single
        Dim tmin_bis As Single

        ' stesso effetto all'incirca della funzione che calcola il root water uptake
        'ora prendo sulla curva solo 2 punti: t=7 e t=30

        '7 --> 65000
        '30 -> 1300000

        tmin_bis = t

        If tmin_bis < 1 Then tmin_bis = 1
        ' Temperature is floored at 1 because t^-3.64 goes to infinity at 0 and is NaN for
        ' negative t. The result is scaled by 1000 / (pi * root_diameter), so root_diameter must
        ' be non-zero.
        rr_f_temp = (64934.88 + 1.09E+9 * tmin_bis ^ (-3.64)) * (1000.0 / (pi * root_diameter))

    End Function

    Public Sub calculate_factors_nfruit()
        'temperature factor for the number of fruits per node

        Dim temp_factor As Single

        temp_factor = 1.0
        If tmax > 45 Then
            temp_factor = 0
        Else

            If tmax > 35 Then
                ' The factor falls linearly from 1 at 35 C to 0 at 45 C, so tmax = 40 gives 0.5.
                temp_factor = 1 - (tmax - 35) / 10
            End If

        End If
        ' t_factor_nfruit is multiplied, not assigned, so it accumulates across days until the
        ' caller resets it.
        t_factor_nfruit = t_factor_nfruit * temp_factor
    End Sub
    Private Function ep_pot_day(ByVal rs_day)
        ep_pot_day = 37080.0 * qd * rs_day / (beta1 + beta2 * vpd_dayt) * vpd_dayt / patm

    End Function
    Sub dewar_far_gb(ByVal q As Single, ByVal t_air As Single, ByVal e_air As Single, ByVal wind_above As Single)

        'coupled canopy photosynthesis, stomatal conductance and energy balance (DEWAR model)

        Dim Rgas, scroom As Single
        Dim teta_temp, alfax_temp, ckc_temp, delhkc_temp, cko_temp, delhko_temp As Single
        Dim ctes_temp, delhtes_temp, cvcx_temp, delhvcx_temp, cjx_temp, delhjx_temp As Single
        Dim crd_temp, delhrd_temp, d0_temp, gs0_temp, tlai, o2 As Single
        Dim windk, wind0p, disp_plant, leaf_length, vpd_air As Single
        Dim beta_a, beta_b, FRACT, atcair_p As Single
        Dim tsky, appr1, appr2, w1, w2, longin, seb, irs, gnew As Single
        Dim gh, u, l, g, ras, ra, rh As Single
        Dim tes, kc, ko, vcmax, jmax As Single
        Dim ck1, c_2, p1, p2 As Single
        Dim asolver2, bsolver2, csolver2, dsolver2, c1solver2, d1solver2, e1solver2 As Single
        Dim SL, SH As Single
        Dim a_rub, xh, gsh, ah As Single
        Dim a, b, c, disc, jpot As Single
        Dim a_elec, xj, gsj, ad As Single
        Dim rue, g1, rc, evapp, eps, h_sens, ebresid As Single
        Dim i, j As Int32

        Rgas = 8.31 '!Gas Constant
        scroom = 0.067 '!Psychometric Constant (1mb/C)

        ' With the dynamic option off, Vcmax and Jmax are not scaled by leaf aging.
        If i_option_dynamic = 0 Then
            factor_aging = 1.0
        End If

        teta_temp = teta_f
        alfax_temp = alfa_f
        ckc_temp = ckc_f
        delhkc_temp = delhkc_f
        cko_temp = cko_f
        delhko_temp = delhko_f
        ctes_temp = ctes_f
        delhtes_temp = delhtes_f

        cvcx_temp = cvcx_f * factor_aging
        delhvcx_temp = delhvcx_f
        cjx_temp = cjx_f * factor_aging
        delhjx_temp = delhjx_f
        crd_temp = crd_f
        delhrd_temp = delhrd_f
        d0_temp = d0_f
        g0p = gs0_f
        mp = m_f

        'Conversion par radiation to watts: 4.6667 J s-1 m-2
        'To visible radiation (as a fraction of total short wave): 0.45

        tlai = rm_f
        o2 = 210.0 'oxygen concentration

        '    !*************************************************************
        '    !***        PHOTOSYNTHESIS MODEL FOR TREE CANOPIES         ***
        '    !*************************************************************

        windk = (1 - gc_tree) * wind_above  '!attenuation of wind within the canopy

        wind0p = 0.5 * windk '!wind speed at height 0 (zero-plane displacement, i.e. within the canopy

        ' The 0.1 floor keeps the Reynolds number in convection above zero, since that routine
        ' divides by its square.
        disp_plant = max(0.1, 0.5 * (wind_above + wind0p))
        '*****
        leaf_length = Math.Sqrt(area_single_leaf * 4 / pi) '!leaf characterisic dimension
        co2 = 0.0
        vpd_air = es(t_air) - e_air
        If vpd_air < 0.0 Then vpd_air = 0.0
        gs0_temp = g0p

        ' mp is reloaded from m_f on every call, so this VPD reduction does not compound between
        ' calls. Example: vpd_air equal to d0_temp halves mp.
        mp /= 1 + vpd_air / d0_temp

        'i = tree
        'j = counter
        i = 0
        j = 0

        beta_a = 1 - solrad / (0.75 * rext)
        If beta_a < 0.0 Then beta_a = 0.0

        atcair_p = t_air

        beta_b = 0.7 + 0.0000595 * (10 * emedio) * Math.Exp(1500 / (atcair_p + 273))

        FRACT = beta_a + (1 - beta_a) * beta_b
        tcan = t_air

        ' Canopy temperature is found by iteration: each pass moves tcan by a fifth of the
        ' correction implied by the energy-balance residual. The loop stops once |ebresid| <= 1 or
        ' after 100 corrections. tcan, gs, ci, co2 and evap then hold the values of the last pass.
        While True

            ' Despite its name, tsky is the canopy temperature in kelvin, and all Arrhenius terms
            ' below use it.
            tsky = tcan + 273
            appr1 = 4.58545 + 0.0584639 * atcair_p
            w1 = -0.0333 * atcair_p ^ 2.0 + 0.1121 * atcair_p + 315.72
            w2 = 0.98 * w1
            appr2 = 0.98 * appr1
            longin = w1 * FRACT
            seb = appr1 * FRACT

            ' q is PAR in umol m-2 s-1. Dividing by 4.6667 gives PAR in W m-2, and dividing by
            ' 0.45 gives total shortwave. Example: q = 2100 gives 450 W m-2, then 1000 W m-2.
            irs = q / 4.6667 / 0.45
            gnew = 0.7 * irs + longin + seb * atcair_p - w2 - appr2 * tcan

            'convective heat transfer
            convection(disp_plant, tcan - t_air, leaf_length, gh)

            u = gh / 0.0224
            l = u / 1.32
            g = u / 0.93

            gh = g * 0.0224

            'canopy boundary-layer resistance
            ras = 1 / l + tlai

            'canopy aerodynamic resistance
            ra = 1.0 / (g / 0.0224)

            rh = 1 / gh

            'CALCULATIONS OF PHOTOSYNTHESIS PARAMETERS

            tes = tfunc(ctes_temp, delhtes_temp, tsky)
            kc = tfunc(ckc_temp, delhkc_temp, tsky)
            ko = tfunc(cko_temp, delhko_temp, tsky)

            rd = tfunc(crd_temp, delhrd_temp, tsky)

            vcmax = tfunc(cvcx_temp, delhvcx_temp, tsky)

            jmax = tfunc(cjx_temp, delhjx_temp, tsky)

            'Rubisco-limited rate
            ck1 = vcmax
            c_2 = tes
            p2 = 1
            p1 = kc * (1.0 + o2 / ko)

            ' The cubic is normalised by g0p * p2^2, so gs0_f must be non-zero.
            asolver2 = g0p * p2 ^ 2
            bsolver2 = p2 * ((1 + ras * g0p) * (ck1 - rd * p2) + g0p * (2 * p1 - ca * p2) + ck1 * mp)
            csolver2 = (1 + ras * g0p) * (p1 * ck1 - ck1 * tes * p2 - 2 * p1 * rd * p2) + ck1 * mp * (ck1 * ras - rd * p2 * ras - ca * p2 + p1) + g0p * p1 * (p1 - 2 * p2 * ca)
            dsolver2 = (1 + ras * g0p) * p1 * (-ck1 * tes - rd * p1) - ck1 * mp * (ck1 * tes * ras + p1 * (rd * ras + ca)) + g0p * ca * p1 ^ 2

            c1solver2 = bsolver2 / asolver2
            d1solver2 = csolver2 / asolver2
            e1solver2 = dsolver2 / asolver2

            ' If ROOT3 returns its 999 sentinel, a_rub is evaluated at ci = 999.
            SL = ROOT3(c1solver2, d1solver2, e1solver2)
            a_rub = ck1 * (SL - tes) / (p2 * SL + p1)

            xh = SL
            gsh = g0p + mp * a_rub / (xh - tes)

            'NET ASSIMILATION RATE OF BIG LEAF VERTICALLY INTEGRATED
            ah = a_rub - rd

            'electron-transport-limited rate
            a = teta_temp
            b = -(alfax_temp * q + jmax)
            c = alfax_temp * q * jmax
            disc = b ^ 2 - 4 * a * c

            If disc > 0.0 Then
                ' This is the smaller root of teta*J^2 - (alfa*Q + Jmax)*J + alfa*Q*Jmax = 0, the
                ' non-rectangular hyperbola for electron transport.
                jpot = (-b - Math.Sqrt(disc)) / (2 * a)

                ck1 = jpot
                c_2 = tes
                ' The electron-limited rate uses the form J*(C - tes)/(4*C + 8*tes), in place of
                ' the Rubisco form Vcmax*(C - tes)/(C + Kc*(1 + O/Ko)).
                p2 = 4.0
                p1 = 8 * tes

                asolver2 = g0p * p2 ^ 2
                bsolver2 = p2 * ((1 + ras * g0p) * (ck1 - rd * p2) + g0p * (2 * p1 - ca * p2) + ck1 * mp)
                csolver2 = (1 + ras * g0p) * (p1 * ck1 - ck1 * tes * p2 - 2 * p1 * rd * p2) + ck1 * mp * (ck1 * ras - rd * p2 * ras - ca * p2 + p1) + g0p * p1 * (p1 - 2 * p2 * ca)
                dsolver2 = (1 + ras * g0p) * p1 * (-ck1 * tes - rd * p1) - ck1 * mp * (ck1 * tes * ras + p1 * (rd * ras + ca)) + g0p * ca * p1 ^ 2

                c1solver2 = bsolver2 / asolver2
                d1solver2 = csolver2 / asolver2
                e1solver2 = dsolver2 / asolver2

                SH = ROOT3(c1solver2, d1solver2, e1solver2)

                a_elec = ck1 * (SH - tes) / (p2 * SH + p1)

                'STOMATAL CONDUCTANCE [m/s]
                xj = SH
                gsj = g0p + mp * a_elec / (xj - tes)

                'NET ASSIMILATION RATE OF BIG LEAF VERTICALLY INETGRATED [umol (co2) m-2(crop soil)s-1]
                ad = a_elec - rd
            End If

            'WHICH ONE IS THE GOVERNING RATE LIMIT?
            rue = min(ah, ad)
            ' On a tie the Rubisco-limited solution is kept.
            If rue = ah Then
                gs = gsh
                ci = xh
            Else
                gs = gsj
                ci = xj
            End If

            ' A negative internal CO2 is replaced by minimum conductance, ci equal to ambient, and
            ' a net loss equal to dark respiration.
            If ci < 0.0 Then
                gs = gs0_temp
                ci = ca
                rue = -rd
            End If

            ' 0.044 converts umol CO2 to mg CO2 (44 g mol-1).
            co2 = rue * 0.044

            g1 = gs * 0.0224
            rc = 1 / g1

            ' This is the Penman-Monteith form, with 0.067 as the psychrometric constant. Dividing
            ' by 2450, the latent heat of vaporisation in J g-1, turns the energy flux into a
            ' water flux.
            evapp = (delta(t_air) * gnew + rhocp(t_air, emedio) * vpd_air / ra) / (delta(t_air) + 0.067 * (1 + rc / ra))

            evap = evapp / 2450

            eps = co2 / evap

            'START EVAPORATION
            h_sens = gnew - evapp
            ebresid = gnew - evapp - rhocp(t_air, emedio) * (tcan - t_air) / rh

            If Math.Abs(ebresid) > 1 And j < 100 Then
                tcan += ebresid * rh / rhocp(t_air, emedio) / 5
                j += 1
            Else
                Exit While
            End If
        End While

        'END EVAPORATION
    End Sub
    ''' <summary>
    ''' Returns one real root of x^3 + a1*x^2 + A2*x + A3 = 0, found on the reduced cubic y^3 + AA*y
    ''' + BB = 0 with x = y - a1/3. When the cubic has three real roots the third one is returned,
    ''' otherwise the first. The module-level pi is assigned here, and rshoot, rr_f_temp and the
    ''' leaf size in dewar_far_gb read it, so they depend on pi having been set before they run.
    ''' </summary>
    Public Function ROOT3(ByVal a1, ByVal A2, ByVal A3)

        'A1               gradient of such a response curve at the current irradiance
        'A2               response of the light-saturated rate of assimilation to C[i]
        'A3               the value of assimilation at C[i]=0

        ' Function berechnet den reelen ersten Wurzelwert einer
        ' Polynomial-Gleichung der Form X3+A1X2+A2X+A3=0

        pi = 3.1416

        Dim DISCRE, AA, BB As Single
        Dim factor As Single
        Dim S1, S2, S3, S4, S5, S6, S7, S8, S9, S10, S11, S12, S13 As Single
        Dim XI1, XR1, XI2, XR2, XI3, XR3 As Single
        Dim INDIKA As Int32

        AA = A2 - (a1 ^ 2.0) / 3.0
        BB = A3 + (2.0 * a1 ^ 3.0) / 27.0 - (a1 * A2) / 3.0
        DISCRE = BB ^ 2 / 4.0 + AA ^ 3 / 27.0


        XR1 = 0.0 : XR2 = 0.0 : XR3 = 0.0 : INDIKA = 0
        If DISCRE >= 0.0 Then
            If DISCRE = 0.0 Then

                S11 = Math.Sqrt(DISCRE)
                S12 = -BB / 2.0 + S11
                If S12 > 0.0 Then
                    S9 = S12 ^ (1.0 / 3.0)
                Else
                    S9 = -((-S12) ^ (1.0 / 3.0))
                End If

                XR1 = 2.0 * S9
                XR2 = -S9
                XR3 = -S9
                INDIKA = 3
            Else

                S6 = Math.Sqrt(DISCRE)
                S7 = -BB / 2.0 + S6
                S8 = -BB / 2.0 - S6
                If S7 > 0.0 Then
                    S9 = S7 ^ (1.0 / 3.0)
                Else
                    ' Raising a negative Single to 1/3 gives NaN, so the cube root of a negative
                    ' value is taken on its magnitude and the sign is restored.
                    S9 = -((-S7) ^ (1.0 / 3.0))
                End If

                If S8 > 0.0 Then
                    S10 = S8 ^ (1.0 / 3.0)
                Else
                    S10 = -((-S8) ^ (1.0 / 3.0))
                End If

                XR1 = S9 + S10
                INDIKA = 2
            End If
        Else

            S1 = -(AA ^ 3) / 27.0
            S2 = -BB / 2.0 / Math.Sqrt(S1)
            S4 = Math.Sqrt(1.0 - S2 ^ 2)
            S3 = S4 / S2
            S5 = Math.Atan(S3)
            If S5 < 0.0 Then
                factor = -1.0
            Else
                factor = 1.0
            End If
            XR1 = factor * 2.0 * Math.Sqrt(-AA / 3.0) * Math.Cos(S5 / 3.0)
            XR2 = factor * 2.0 * Math.Sqrt(-AA / 3.0) * Math.Cos(S5 / 3.0 + (2.0 * pi) / 3.0)
            XR3 = factor * 2.0 * Math.Sqrt(-AA / 3.0) * Math.Cos(S5 / 3.0 + (4.0 * pi) / 3.0)
            INDIKA = 1
        End If

        XI1 = XR1 - a1 / 3.0
        XI2 = XR2 - a1 / 3.0
        XI3 = XR3 - a1 / 3.0

        If INDIKA = 1 Then
            S13 = XI3
        Else
            S13 = XI1
        End If

        ' With one real root XR2 and XR3 stay 0, so XI2 and XI3 equal -a1/3, and the 999 sentinel
        ' then fires only if a1 > 0 and the real root is negative.
        If XI1 < 0.0 And XI2 < 0.0 And XI3 < 0.0 Then
            S13 = 999.0
        End If

        ROOT3 = S13
    End Function

    Sub convection(ByVal wind As Single, ByVal tau As Single, ByVal dimension As Single, ByRef gh As Single)

        Dim vk As Single
        Dim TBOUND_NEW As Single
        Dim GRASHOF_NEW As Single
        Dim nusselt_red As Single
        Dim nusselt_forced As Single
        Dim gh_forced As Single
        Dim gh_free As Single
        Dim PRL As Single
        Dim PRT As Single

        vk = 0.0000151
        'TAU     : THE DIFFERENCE BET CANOPY AND ATMOSPHERE (k)
        TBOUND_NEW = wind * dimension / vk

        GRASHOF_NEW = 158000000.0 * dimension ^ 3 * tau
        PRL = 0.7
        PRT = GRASHOF_NEW * PRL
        If TBOUND_NEW < 20000.0 Then
            nusselt_forced = 0.6 * TBOUND_NEW ^ 0.5
        Else
            nusselt_forced = 0.032 * TBOUND_NEW ^ 0.8
        End If
        'Nu = (0.6 * Re ^ 0.5 ) for laminar flow near the interface
        'Nu = (0.032 * Re^0.8 ) for turbulanet flow > 20000
        gh_forced = 0.0000215 * nusselt_forced / dimension

        If PRT < 10000000.0 Then
            nusselt_red = 0.5 * PRT ^ 0.25
        Else
            nusselt_red = 0.15 * PRT ^ (1.0 / 3.0)
        End If
        gh_free = 0.0000215 * nusselt_red / dimension

        ' Gr/Re^2 selects the regime: below 0.7 forced convection, above 10 free convection, and
        ' in between a blend (f^3.2 + g^3.2)^(1/3.2). Note that 0.3125 = 1/3.2.
        If GRASHOF_NEW / TBOUND_NEW ^ 2 < 0.7 Then
            gh = gh_forced
        Else
            If GRASHOF_NEW / TBOUND_NEW ^ 2 > 10.0 Then
                gh = gh_free

            Else
                gh = (gh_forced ^ 3.2 + gh_free ^ 3.2) ^ 0.3125
            End If
        End If

    End Sub


    Sub photosyn()

        Dim DTS, tcano, TDAY, TPN2, net_day, ep_light, net_light As Single
        Dim atcair_p, RS_H_TEM, LAIsun, LAIshaded, flaisun, qpar, qparsha As Single
        Dim APAR_HSUN, APAR_HSHA, APAR_HEVEN, GT As Single
        Dim EVAPsun, EVAPsha, ADsun, ADsha, ADHJ_sun, ADHJ_cup As Single
        Dim GSsun, GSsha, XHsun, XHsha, INCSUN, TLEAFsun, tleafsha As Single
        Dim ep1p, ep2s, ADtime, GW, TGW, evap_sha_day, ep_hour As Single

        Dim hh As Int32
        Dim yy As Int32
        Dim i As Int32

        'dewar main part
        g0p = gs0_f

        DTS = 3600 * delt
        hh = doy
        yy = i_year

        tcano = 0.5 * (tmax + tmin)

        TDAY = 0.0
        TPN2 = 0.0
        net_day = 0.0
        ep_light = 0.0
        net_light = 0.0

        ' The hourly arrays are read at indices 1..n_period_day, and index 0 is never used.
        For i = 1 To n_period_day

            hh = i

            tair = tair_h(i)
            atcair_p = tair

            RS_H_TEM = rs_h(i)

            vpd = (es(tair)) - emedio
            vpd = max(vpd, 0.05)

            LAIsun = laisun_h(hh)
            LAIshaded = laishade_h(hh)
            ' With no sunlit leaf area, all of lai is treated as shaded, which keeps flaisun from
            ' being 0/0.
            If LAIsun = 0.0 Then LAIshaded = lai
            flaisun = LAIsun / (LAIsun + LAIshaded)

            qpar = iparsun_h(hh)
            qparsha = iparshade_h(hh)

            APAR_HSUN = apardir_h(hh)
            APAR_HSHA = apardif_h(hh)
            APAR_HEVEN = apardir_h(hh) + apardif_h(hh)

            GT = 2.6 * u2_h(i) / (6.6 - Math.Log(h_plants))

            ' Below 20 of solar radiation the hour is treated as night. Only dark respiration is
            ' counted, evaluated at the tcan left by the latest dewar_far_gb run.
            If (RS_H_TEM > 20.0) Then
                'sunlit leaves
                lai_part = LAIsun
                dewar_far_gb(qpar, tair, emedio, GT)
                EVAPsun = evap
                ADsun = co2
                ADHJ_sun = co2_gross
                GSsun = gs
                XHsun = ci
                INCSUN = tcan

                'shaded leaves
                lai_part = LAIshaded
                dewar_far_gb(qparsha, tair, emedio, GT)
                EVAPsha = evap
                ADsha = co2
                ADHJ_cup = co2_gross
                GSsha = gs
                XHsha = ci
                tleafsha = tcan

                TLEAFsun = INCSUN

            Else

                LAIshaded = lai
                LAIsun = 0.0
                rd = tfunc(crd_f, delhrd_f, tcan + 273)
                ADsha = -rd * 0.044
                ADHJ_cup = 0.0
                ADsun = -rd * 0.044

                gs = g0p
                ' 1.6 is the ratio of water-vapour to CO2 diffusivity, and 18 g mol-1 converts
                ' moles of water to grams.
                EVAPsha = 1.6 * gs * vpd / 103.0 * 18.0

                EVAPsun = EVAPsha

                GSsha = gs
                GSsun = gs
                tleafsha = tair
                TLEAFsun = tleafsha
            End If

            ep1p = LAIsun * EVAPsun / 1000
            ep2s = LAIshaded * EVAPsha / 1000
            TDAY = TDAY + (ep1p + ep2s) * DTS
            If RS_H_TEM > 20.0 Then
                net_light = net_light + (ADsun * LAIsun + ADsha * LAIshaded) / 1000 * DTS
                ep_light = ep_light + (ep1p + ep2s) * DTS
            End If

            net_day = net_day + (ADsun * LAIsun + ADsha * LAIshaded) / 1000 * DTS

            ' Adding back rd * lai * 0.044 turns net into gross assimilation for the hour, which
            ' is then clipped at zero.
            ADtime = (ADsun * LAIsun + ADsha * LAIshaded + rd * lai * 0.044) / 1000.0 * DTS
            GW = (ADsun * LAIsun + ADsha * LAIshaded) / 1000 * DTS / delt
            ADtime = max(ADtime, 0)
            TPN2 = TPN2 + ADtime

            TGW = net_day
            evap_sha_day = evap_sha_day + EVAPsha * DTS
            ep_hour = ep1p + ep2s

            If i_code_output(12) <> 0 Then hourly_out(i, GSsun, GSsha, ep_hour, GW, TLEAFsun)
        Next i


        'GP = CO2 ASSIMILATION RATE BY CO2 BINARY PROCESS AND MAINTENANCE VALUE; RATE CALC ON LEAF AREA BASIS

        gross_phot = TPN2 * 30 / 44
        gross_phot = max(gross_phot, 0)
        ep_tree_max = TDAY
    End Sub

    Sub hourly_out(ByVal ipx As Int32, ByVal gs_sun As Single, ByVal gs_shade As Single, ByVal ep_sun_shade As Single, ByVal net_phot_tree As Single, ByVal tcanopy As Single)
        Dim period_time As DateTime
        ' Each row is stamped at the middle of its interval. Example: ipx = 1 with 24 periods
        ' gives 00:30 of xdate.
        period_time = xdate.AddHours((ipx - 0.5) / n_period_day * 24.0)

        ' The file is opened in append mode and closed for every row. Str writes a "." decimal
        ' point and a leading space for non-negative values, while the date takes the current
        ' culture's format.
        Using outfile As IO.StreamWriter = New IO.StreamWriter(work_dir_complete & "\" & "output_hourly_" & run_name & ".csv", True)
            outfile.WriteLine(period_time & "," & Str(tair) & "," & Str(vpd) & "," & Str(gs_sun) & "," & Str(gs_shade) & "," & Str(3600 * ep_sun_shade) & "," & Str(net_phot_tree) & "," & Str(tcanopy))
        End Using

    End Sub

    Sub cp_incX(ByVal temp_h As Single, ByVal interep As Single, ByVal xip As Single, ByRef cp_inc As Double)

        Dim xla As Double
        Dim ca As Double
        Dim cd As Double
        Dim rc As Double
        Dim corg As Double
        Dim dels As Double
        Dim tempk As Double
        Dim appo1 As Double
        Dim appo2 As Double
        Dim fr As Double
        Dim ch1 As Double
        Dim app1 As Double
        Dim fr1 As Double
        Dim inter As Double


        xla = 4153.5
        ca = 12888.8  '[KPa]
        rc = 139500.0

        'rc = calore di combust. della foglia

        cd = 2.567E+18

        'cd = densità z I *costante di Arrhenius  [mol M-2]

        corg = 1.6

        'corg [----] = parametro che esprime la dipendenza dell'assorbimento di zI
        'con la temperatura dal grado di ricoprimento
        'del substrato con l'ossigeno.
        dels = 277.0  'dels [K]

        rc = rc / cd
        ch1 = ca - xla

        tempk = temp_h + 273.15 'K

        'calcolo del grado di ricoprimento iniziale:

        appo1 = corg * dels * (tempk - dels) / tempk
        appo2 = Math.Exp(appo1)
        ' The fraction is logistic in temperature and equals 0.5 when tempk equals dels (277 K).
        fr = appo2 / (1.0 + appo2)

        appo1 = rc * Math.Exp(ch1 / tempk)
        app1 = cd * Math.Exp(-ca / tempk)

        ' An interep below 1 is used as is. From 1 up it is reduced by the fraction xip.
        If interep < 1.0 Then
            inter = interep
        Else
            inter = interep * (1 - xip)
        End If
        fr1 = appo1 - (appo1 - inter) * Math.Exp(-app1)

        If fr1 < 1.0 Then
            cp_inc = 0.0
        Else
            cp_inc = fr1 * fr
            fr1 = fr1 - cp_inc
        End If

        ' The results also go out through the module fields zinterep and zxip, not only through
        ' cp_inc.
        zinterep = fr1
        zxip = fr

    End Sub

    Sub phenol_olive()

        Dim e As Single
        Dim j As Int32

        Dim temp_f_stage_dtts(7) As Single
        Dim temp_v_stage_dtts(7) As Single

        ' Only indices 1 to 5 of the fruit stages and 1 to 3 of the leaf stages are filled, as in
        ' phenol. The array bounds are 0 to 7.
        temp_f_stage_dtts(1) = tt_budbreak
        temp_f_stage_dtts(2) = tt_flower_start
        temp_f_stage_dtts(3) = tt_flower_end
        temp_f_stage_dtts(4) = tt_fruit_start
        temp_f_stage_dtts(5) = tt_fruit_end
        temp_v_stage_dtts(1) = tt_start_leaf
        temp_v_stage_dtts(2) = tt_end_leaf
        temp_v_stage_dtts(3) = tt_leaf_aging

        'Pettenkofer (1854) was the first to observe that autumn trees 
        'begin to lose their leaves when the average air temperature falls below 5°C and do not resume growth until air temperature consistently exceeds 5°C. 
        'Base temperature used to calculate cumulative degree-days. 
        sumdtt_fstage(f_stage) = sumdtt_fstage(f_stage) + thermal_time_day(t_base)
        'Temperate-zone deciduous tree species enter a state of dormancy most of what 
        'is known as endodormancy-during autumn and winter as part of the seasonal cycle
        'To break endodormancy, and resume growth after the cold winter,
        'temperate-zone deciduous trees have to fulfill some chilling requirement. 
        If f_stage = 0 Then
            Call chill_hour(e, n_hours_below)
            sum_chill_hours = sum_chill_hours + e
            ' The running chill sum is never allowed below zero.
            sum_chill_hours = max(0, sum_chill_hours)

            If sum_chill_hours >= p1f_hours Then
                f_stage = 1
                chilling_factor = 1.0
                v_stage = 0
            End If
        ElseIf f_stage = 1 Then
            'winter rest!
            'Dormancy resolved

            If (sumdtt_fstage(1) > tt_budbreak) Then
                f_stage = 2
                sumttr = 0.0
                ' fstage is indexed (simulation year, stage), so it must cover iyearsim and stages
                ' 0 to 6.
                fstage(iyearsim, f_stage) = xdate
                sumdtt_fstage(1) = 0.0
            End If

        ElseIf f_stage = 2 Then
            If (sumdtt_fstage(2) > tt_flower_start) Then
                f_stage = 3
                fstage(iyearsim, f_stage) = xdate
                bloom_date = xdate
                n_days_bloom = 0
                n_days_ok = 0
                swf_flower_sum = 0.0
                sumdtt_fstage(2) = 0.0
            End If
        ElseIf f_stage = 3 Then
            If (sumdtt_fstage(3) > tt_flower_end) Then
                f_stage = 4
                fstage(iyearsim, f_stage) = xdate
                sumdtt_fstage(3) = 0.0
            End If
        ElseIf f_stage = 4 Then
            If (sumdtt_fstage(4) > tt_fruit_start) Then
                f_stage = 5
                fstage(iyearsim, f_stage) = xdate
                sumdtt_fstage(4) = 0.0
            End If
        ElseIf f_stage = 5 Then
            If (sumdtt_fstage(5) > Val(phenology_data("tt_oil_start"))) Then
                f_stage = 6
                fstage(iyearsim, f_stage) = xdate
                sumdtt_fstage(5) = 0.0
            End If
        ElseIf f_stage >= 6 Then
            If (f_stage = 7 Or sumdtt_fstage(6) > tt_fruit_end) Then
                ' Stage 6, or 7 after a full harvest, wraps back to 0 and closes the yearly cycle.
                f_stage = 0
                fstage(iyearsim, f_stage) = xdate
                sumdtt_fstage(6) = 0.0
            End If
        End If

        If v_stage <= 1 Then

            sumttr = sumttr + thermal_time_day(t_base)    'Base temperature used to calculate cumulative degree-days.
            ttr = 200.0
            ' rstage is 1 for the first 200 degree-days counted since sumttr was last reset on
            ' entering stage 2.
            If sumttr < 200.0 Then
                rstage = 1

            Else
                rstage = 0
            End If

        End If

        If f_stage > 0 And f_stage < 6 Then
            xstage = f_stage + sumdtt_fstage(f_stage) / temp_f_stage_dtts(f_stage)
        End If
        If v_stage > 0 Then
            ystage = v_stage + sumdtt_vstage(v_stage) / temp_v_stage_dtts(v_stage)
        End If

        ' On start_spring_day, a tree still in stage 0 jumps to stage 2. Its chilling_factor is
        ' the fraction of the requirement met: for example, 600 of 800 hours gives 0.75. The chill
        ' sum is reset on this day every year, and p1f_hours must be non-zero.
        If (doy = start_spring_day) Then

            If f_stage = 0 Then
                i_code_chill = 0
                f_stage = 2

                chilling_factor = sum_chill_hours / p1f_hours

                If (chilling_factor = 0.0) Then
                    jstage = 0
                    chilling_factor_fruit = 0.0
                Else
                    jstage = 1
                    chilling_factor_fruit = min(chilling_factor, 1)

                End If
            Else

                chilling_factor_fruit = min(chilling_factor, 1)
            End If
            sum_chill_hours = 0.0
        End If

        If f_stage = 0 Or f_stage > 5 Then
            ' Leaf fall is only possible while days are shortening. When it happens, dormancy
            ' starts and the stage sums 1 to 6 are cleared.
            If v_stage = 1 And rate_daylength(latitude_deg, doy) < 0.0 Then
                chill_hour(e, n_hours_below)
                sum_n_hours_below = sum_n_hours_below + n_hours_below
                If (sum_n_hours_below > sum_n_hours_below_threshold) Then
                    v_stage = 0
                    sum_n_hours_below = 0.0

                    sumdtt_leaf_out = 0.0

                    For j = 1 To 6
                        sumdtt_fstage(j) = 0.0
                    Next j
                End If
            End If
        End If

        ' Leaf-out heat is summed only while days are lengthening.
        If v_stage = 0 And rate_daylength(latitude_deg, doy) > 0.0 Then
            sumdtt_leaf_out = sumdtt_leaf_out + thermal_time_day(t_base)
            If (sumdtt_leaf_out > tt_start_leaf) Then
                v_stage = 1
                sumdtt_leaf_out = 0.0
                vstage(iyearsim, v_stage) = xdate
            End If
        End If


    End Sub

End Module
