Option Strict Off
Option Explicit On

Partial Module Module1

	'-----------------------------------------------------------------------------------------
	'Purpose: Define variables used in the program
	'-----------------------------------------------------------------------------------------
	'----------------------------------------------------------------------------------------------------------------
	'The next subroutine distributes the carbon resrve or carbon supply (which depened on the fruit development stage and the
	'phenological state of the tree) among the different plant components (fruits, fine roots, leaves, branches, coarse roots)
	'using different allocation criteria.  Moreover, it computes the growth respirations and growth rates of each plant components
	'----------------------------------------------------------------------------------------------------------------
    Public Sub allocation()
        'Purpose:To define the allocation of assimilates to the different plant components
        'Local variables
        Dim c_s_l As Single 'carbon left over after the allocation to the plant components (Mg C ha-1)
        Dim growth_fruit As Single  'percentage of demand for fruit with respect to total within each period
        Dim demand_fruit_mass As Single
        Dim growth_leaves As Single
        Dim growth_stem As Single
        Dim growth_fine_root As Single
        Dim growth_coarse_root As Single
        Dim resp_fruit As Single
        Dim resp_leaves As Single
        Dim resp_branch As Single
        Dim resp_fine_root As Single
        Dim gwdfc As Single, gwdsc As Single, gwdlc As Single, gwdbc As Single
        Dim gro_top As Single
        Dim g_reserv As Single
        Dim gro_frt As Single
        Dim gwbuds As Single
        Dim gro_frt_dw As Single
        Dim demand_fruit_gluc As Single
        Dim av_tmp As Single 'average air temperture (°C)
        Dim gc_av As Single 'carbon available for growth (Mg C ha-1)
        Dim res_r1 As Single 'amount of the reseve carbon available to leaves (Mg C ha-1)
        Dim res_r2 As Single 'amount of the reseve carbon available to roots (Mg C ha-1)
        Dim yr As Integer
        Dim ob As Integer
        Dim [or] As Integer
        Dim os As Integer
        Dim gro_stem_total As Single
        delta_c_reserve_gluc = 0
        resp_g_above = 0
        resp_g_below = 0
        gwroots = 0
        gwleaf = 0
        gwcroots = 0
        gwstem = 0
        gwbranch = 0
        gwfruit = 0
        fruit_gluc_demand = 0
        gcleaf = 0
        gccroots = 0
        gcstem = 0
        gcbranch = 0
        growth_leaves = 0
        resp_g = 0
        ' Example: 5 Mg ha-1 of active branch and 3 of active coarse root give a critical reserve
        ' of 0.8.
        c_reserve_gluc_crit = 0.1 * (wbranch_active + wcroots_active)
        av_tmp = 0.6 * tmax + 0.4 * tmin
        If (i_option_carbon = 1) Then senes()
        '************************************************
        g_reserv = 0
        res_r1 = 0
        ' The reserve is drawn down only above the critical level, releasing the excess divided by
        ' g_reserv per call. The divisor is 150 in fruit stage 5 and 120 in vegetative stage 1,
        ' and 120 wins when both hold. Example: reserve 2.0, critical 0.8 and v_stage 1 release
        ' 1.2/120 = 0.01.
        If (c_reserve_gluc > c_reserve_gluc_crit) Then
            If (f_stage = 5) Then g_reserv = 150
            If (v_stage = 1) Then g_reserv = 120
            If g_reserv > 0 Then
                res_r1 = (c_reserve_gluc - c_reserve_gluc_crit) / g_reserv
            Else : res_r1 = 0
            End If
        Else
            ' At or below the critical level nothing is released, and 20% of the current supply is
            ' diverted into the reserve instead.
            res_r1 = 0
            c_reserve_gluc = c_reserve_gluc + 0.2 * c_supply_gluc
            c_supply_gluc = 0.8 * c_supply_gluc
        End If
        c_supply_gluc = c_supply_gluc + res_r1 'add fraction from the reserve
        c_reserve_gluc = c_reserve_gluc - res_r1 'subscract fraction from the reserve
        '************************************************
        gc_av = c_supply_gluc 'Available carbon for growth equals to the available carbon
        'IF THERE ISN'T CARBON AVAILABLE FOR GROWTH CHAGE THE VARIABLES TO 0
        If c_supply_gluc = 0 Then
        Else
            '****************************************************
            'The subsequent part is to determine the demand from fruit
            'First, it computes the demand from each plant component and then
            'The percentage of the byer and reduce important variables when demand is larger than supply
            If (f_stage <> 5) Then
                fruit_gluc_demand = 0               'THE DEMAND IS ONLY WHEN f_stage=5
            ElseIf (wfruit / n_fruit > single_fruit_mass) Then           'When the single fruit mass reaches its maximum no growth occurs
                fruit_gluc_demand = 0
            Else
                growth_fruit = pc_g_fruit_med
                ' Fruit demand is the smaller of the maximum fruit growth converted to glucose and
                ' the fruit share of the supply. Example: 0.001 * 100 / 0.5 = 0.2 against 0.3 *
                ' 0.5 = 0.15 gives 0.15.
                fruit_gluc_demand = min(fruit_growth_rate_max * n_fruit / ratio_dm_gl_fruit, growth_fruit * c_supply_gluc)
                growth_fruit = max(0, growth_fruit)
                demand_fruit_mass = fruit_gluc_demand * ratio_dm_gl_fruit
                ' The fruit share leaves the pool here, so everything after it, including
                ' c_supply_gluc below, excludes fruit.
                gc_av = c_supply_gluc - fruit_gluc_demand
            End If
            gcleaf = 0
            gcstem = 0
            gcbranch = 0
            growth_leaves = 0
            growth_fine_root = 0
            If (v_stage = 1 Or v_stage = 2) Then 'demand from leaves anf fine roots growth
                'When the leaf area doesn't reach its maximum possible value the available carbon is shared between leaves and roots
                If v_stage = 1 And lad < lad_max Then
                    ' Only the leaf share is scaled by swdf2, so water stress moves carbon into
                    ' the leftover, not into fine roots.
                    gcleaf = (1 - pc_g_fine_root) * gc_av * swdf2            'The demand depens on permanent water stress "swdf2"
                    gcstem = 0
                    gcbranch = 0
                    gccroots = 0
                    growth_fine_root = pc_g_fine_root * gc_av
                Else                                                                'Once the leaf area reaches the maximum, the carbon available is only for permanent parts
                    gcleaf = 0
                    ' Stem demand is scaled by swdf2; branch and coarse root demand are not.
                    gcstem = gc_av * pc_g_stem * swdf2           'The demand depens on permanent water stress "swdf2"
                    gcbranch = gc_av * pc_g_branch
                    gccroots = gc_av * pc_g_root
                    growth_fine_root = 0
                End If
            ElseIf (v_stage = 3) Then           'Leaves define the growth demand when v_stage=3
                gcleaf = 0
                gcstem = 0
                gcbranch = 0
                ' growth_leaves is not subtracted when c_s_l is formed, so in stage 3 this 90%
                ' falls into the leftover. Example: of 1.0 available, 0.72 goes to the reserve and
                ' 0.28 to fine roots.
                growth_leaves = 0.9 * gc_av
                growth_fine_root = 0.1 * gc_av
                gccroots = 0
            End If
            ' Carbon not claimed by any sink is split 4/5 into the reserve and 1/5 into fine
            ' roots. That includes what swdf2 withholds from leaves or stem, and all of gc_av when
            ' v_stage is outside 1 to 3. Example: 0.5 left over gives 0.4 to the reserve and 0.1
            ' to fine roots.
            c_s_l = gc_av - gcleaf - gcstem - gcbranch - growth_fine_root - gccroots
            c_reserve_gluc = c_reserve_gluc + c_s_l * 4 / 5
            growth_fine_root = growth_fine_root + c_s_l / 5
            res_r2 = growth_fine_root + gccroots + gcleaf + gcstem + gcbranch
            c_supply_gluc = growth_fine_root + gccroots + gcleaf + gcstem + gcbranch
            '**********************************************************
            'Compute the demands per plant components minus growth respiration
            demand_fruit_gluc = 0
            demand_fruit_gluc = fruit_gluc_demand * ratio_dm_gl_fruit + gccroots * ratio_dm_gl_branch + gcbranch * ratio_dm_gl_branch
            demand_fruit_gluc = demand_fruit_gluc + gcleaf * ratio_dm_gl_leaf + gcstem * ratio_dm_gl_stem + growth_fine_root * ratio_dm_gl_fine_root
            'Total growth respiration (Mg C02 ha-1)
            resp_g = c_supply_gluc - demand_fruit_gluc * 30 / 44 / 0.6
            'Growth respirations from different components
            gwdfc = 1 - ratio_dm_gl_fruit / 0.6 * 30 / 44
            gwdsc = 1 - ratio_dm_gl_stem / 0.6 * 30 / 44
            gwdlc = 1 - ratio_dm_gl_leaf / 0.6 * 30 / 44
            gwdbc = 1 - ratio_dm_gl_branch / 0.6 * 30 / 44
            resp_fruit = fruit_gluc_demand * (1 - ratio_dm_gl_fruit)
            growth_stem = gcstem * (1 - ratio_dm_gl_stem)
            resp_leaves = gcleaf * (1 - ratio_dm_gl_leaf)
            resp_branch = gcbranch * (1 - ratio_dm_gl_branch)
            growth_coarse_root = gccroots * (1 - ratio_dm_gl_branch)
            resp_fine_root = growth_fine_root * (1 - ratio_dm_gl_fine_root)
            resp_g_above = resp_fruit + growth_stem + resp_leaves + resp_branch
            resp_g_below = growth_coarse_root + resp_fine_root
            resp_g = resp_g_above + resp_g_below
            '*********************************************************
            'Growth rates without respiration
            gwroots = growth_fine_root * ratio_dm_gl_fine_root
            gwfruit = demand_fruit_mass
            gwleaf = gcleaf * ratio_dm_gl_leaf
            gwstem = gcstem * ratio_dm_gl_stem
            gwbranch = gcbranch * ratio_dm_gl_branch
            gwcroots = gccroots * ratio_dm_gl_branch
            gro_top = gwroots + gwfruit + gwleaf + gwstem + gwbranch + gwcroots
            ' Seasonal dry matter counts fruit, leaf, branch and stem growth plus half the
            ' leftover carbon. Root growth is not included.
            seasonal_dm = seasonal_dm + gwfruit + gwleaf + gwbranch + gwstem + c_s_l / 2
            '******************************************************************************
        End If
        '*****************************************************
        'from here the growth rate is used to ajust variables
        ob = 1
        [or] = 1
        os = 1
        ' This part also runs when no carbon was available. The growth rates then keep the zeros
        ' set at the top, but the transfers between age classes still happen.
        wfruit = wfruit + gwfruit
        wleaf = wleaf + gwleaf
        '********************************************************
        'SIMULATE THE TRANSFER OF LABILE BIOMASS FROM STEM TO BRANCHES
        gro_frt = gro_stem(ob + 1) / 365
        gro_stem(ob + 1) = gro_stem(ob + 1) - gro_frt
        gro_frt_dw = gro_branch([or] + 1) / 365
        gro_branch([or] + 1) = gro_branch([or] + 1) - gro_frt_dw
        gwbuds = gro_croots(os + 1) / 365
        gro_croots(os + 1) = gro_croots(os + 1) - gwbuds
        wstem = wstem + gwstem
        wbranch = wbranch + gwbranch
        ' Dead mass is whatever the total exceeds the active mass by, recomputed after each
        ' increment.
        wbranch_dead = wbranch - wbranch_active
        wcroots = wcroots + gwcroots
        wcroots_dead = wcroots - wcroots_active
        wwood = wwood + gwstem + gwbranch
        rate_death_leaf = 0
        rate_death_stem = 0
        rate_death_branch = 0
        rate_death_croots = 0
        ' Element 1 collects this call's new growth. gro_stem, gro_branch and gro_croots need an
        ' upper bound of at least 2, and gro_stem at least nbs + 1 for the loop below.
        gro_stem(1) = gro_stem(1) + gwstem
        gro_branch(1) = gro_branch(1) + gwbranch
        gro_branch(2) = gro_branch(2) + gro_frt
        gro_croots(1) = gro_croots(1) + gwcroots
        gro_stem_total = 0
        For yr = 1 To nbs + 1
            gro_stem_total = gro_stem_total + gro_stem(yr)
        Next
        'PHOTOSYNTHETIC CANOPY
        If (wleaf < 0) Then wleaf = 0
        lai = wleaf * sla
        total_tree_biomass = wfruit + wleaf + wstem + wbranch + wcroots + wfrootst + c_reserve_gluc
        ' total_tree_biomass_a is overwritten on every call, so deltab is the change since the
        ' previous call.
        deltab = total_tree_biomass - total_tree_biomass_a
        total_tree_biomass_a = total_tree_biomass
        ' v_per_area is a divisor here and must be nonzero.
        lad = lai / v_per_area
        If (lai > lai_max) Then lai_max = lai
    End Sub

	'-------------------------------------------------------------------------
	'Purpose of this subroutine: Reset the fine roots to their initial values
	'-------------------------------------------------------------------------
	 
	Sub reset_roots()
        'Purpose: To define the values of root dry weight and root length density from their initial values
        'Local variables i and j are used as counters
        Dim i As Integer, j As Integer
        wfrootst = wfrootst_init
		For i = 1 To n_zones
            For j = 1 To n_layer
                ' Arrays are indexed (layer, zone) from 1, and negative initial weights are
                ' clamped to zero.
                wfroots(j, i) = wfroots_init_cell(j, i)
				wfroots(j, i) = max(wfroots(j, i), 0)
				'This are the values for the first day of growth
                rlv(j, i) = wfroots(j, i) * specific_root_length / (frac_area(i) * dlayr(j))
                rlv(j, i) = max(rlv(j, i), 0)
			Next j
        Next i
    End Sub


	'-----------------------------------------------------------------------
	'Purpose of this subroutine: compute the carbon supply of the tree
	Sub carbon_supply()
        'Purpuose:  To compute the gross phtosynthesis of the crop and the maintenance repsiratins, Also makes the first allocation of the reserve
        Dim av_tmp As Single, gcx As Single
        Dim sum_res_a As Single
        Dim res_da As Single, resp_m_prev As Single
        '***********************************************
        'Average air temperature of the day (C)
        av_tmp = 0.6 * tmax + 0.4 * tmin
        '**********************************************
        If (n_fruit = 0) Then
            gross_phot_fruit = 0
        Else
            'To compute photosynthesis of the fruit the subroutine phot_fruit is called
            phot_fruit()
        End If
        ' Without leaf area photosyn is skipped, and only fruit photosynthesis counts.
        If (lai > 0) Then
            photosyn() 'call photosynthesis routine
        Else
            gross_phot = 0
        End If
        gross_phot = gross_phot + gross_phot_fruit
        res_da = 0
        sum_res_a = 0
        ' gross_phot already includes fruit photosynthesis at this point.
        c_supply_gluc = gross_phot  'At this point gross_phot is the potential photosynthesis
        respiration_m() 'call respiration routine for mature trees
        ' With v_stage 0 only half the computed maintenance respiration is charged.
        If v_stage = 0 Then
            resp_m_prev = 0.5 * resp_m
        Else
            resp_m_prev = resp_m
        End If
        rate_death_leaf = 0
        rate_death_stem = 0
        rate_death_branch = 0
        rate_death_croots = 0
        sum_res_a = wleaf + wstem + wbranch_active + wcroots_active
        ' A shortfall is taken from the reserve. If the reserve cannot cover it, respiration is
        ' limited to supply plus reserve, the above- and below-ground parts are scaled by the same
        ' ratio, and the reserve is emptied.
        If (resp_m_prev > c_supply_gluc) Then
            gcx = resp_m_prev - c_supply_gluc
            If (gcx < c_reserve_gluc) Then
                c_reserve_gluc = c_reserve_gluc - gcx
                resp_m = resp_m_prev
            Else
                resp_m = c_supply_gluc + c_reserve_gluc
                ' Example: resp_m_prev 1.0, supply 0.3 and reserve 0.2 give resp_m 0.5, so both
                ' parts are halved.
                resp_m_above = resp_m_above * resp_m / resp_m_prev
                resp_m_below = resp_m_below * resp_m / resp_m_prev
                c_reserve_gluc = 0
            End If
            ' Whenever maintenance respiration exceeds gross photosynthesis, nothing is left for
            ' allocation.
            c_supply_gluc = 0
        Else
            resp_m = resp_m_prev
            c_supply_gluc = c_supply_gluc - resp_m
        End If
    End Sub

	'-----------------------------------------------------------------------------------
	'PURPOSE OF THIS SUBROUTINE: COMPUTE FINAL ANNUAL RATIOS (ONCE A YEAR)
	'-----------------------------------------------------------------------------------
Sub annual_ratios()
        'INPUTS: "above biomass_0", "below_biomass_0" are for total abobe ground plant components and below ground plant components respectibily excluding the new growth,
        '"yield" the total harvested fruit, "wleaf" leaf biomass, "wstem" stem biomas, "wbranch" total branch biomass,
        '"wcroots" coarse root biomass
        'OUTPUTS: "rue_fruit" and "wue_yield_et" are the radiation and water use efficiency for the harvested fruits, "wue_b_ep" water use efficiency based on plant transpiration, "harvest_index" yield/above ground biomass
        If (sum_interc_par > 100) Then
            Dim wtotal As Single, wabove As Single, wbelow As Single
            Dim rt As Single, ro As Single, rs As Single, rbm As Single
            Dim rg As Single, rts As Single, rl As Single, ry As Single
            Dim rr As Single, rb As Single, rroot As Single

            wabove = wleaf + wstem + wbranch + c_reserve_gluc
            wbelow = wcroots + wfrootst
            ' Harvested yield is added back because it has already left the standing biomass.
            growth_above = wabove - above_biomass_0 + yield
            growth_below = wbelow - below_biomass_0
            wtotal = growth_above + growth_below
            rt = growth_above / sum_interc_par
            rbm = (growth_above + growth_below) / sum_interc_par
            rue_fruit = yield / sum_interc_par
            rg = (sum_input_glucose - sum_input_glucose_init) / sum_ep_tree
            wue_b_ep = growth_above / sum_ep_tree
            wue_yield_et = yield / sum_et
            rs = growth_above / wtotal
            rts = growth_below / wtotal
            rl = grolf(1) / wtotal
            ro = yield / wtotal
            ry = gro_stem(1) / wtotal
            rb = (gro_branch(1) + wood_mass_cut) / wtotal
            rr = (wcroots - wcroots0) / wtotal
            rroot = sum_grofrt / wtotal
            ' Harvest index is left unchanged when above-ground growth is zero or negative.
            If (growth_above > 0) Then harvest_index = yield / growth_above
        Else
        End If
    End Sub

	'------------------------------------------------------------------
	' This subroutine is particular function
	'------------------------------------------------------------------
	Function tfunc(ByVal cparam As Single, ByVal delh As Single, ByVal t As Single) As Single
        'purpose: compute an "arxenius" type temperture response function
		Dim r As Single
        'activation energy, in j/mol.
		r = 8.31 'universal gas constant
        ' r is in J mol-1 K-1, so t must be in kelvin and delh in J mol-1 for the exponent to be
        ' dimensionless.
        tfunc = System.Math.Exp(cparam - delh / (r * t))
    End Function


    ''' <summary>
    ''' Piecewise linear in temperature, needing tx1 &lt; tx2 &lt;= tx3 &lt; tx4. Example: tx1 5,
    ''' tx2 15 and air 10 give 0.5.
    ''' </summary>
    Private Function t_trap(ByVal tx1 As Single, ByVal tx2 As Single, ByVal tx3 As Single, ByVal tx4 As Single, ByVal temp_air As Single)
        'purpose: a 4 temperature trapezoid temperture function.
        'inputs:
        '   tx1: no function below this temp. at all.
        '   tx2: function begine to rise from zero back to a level of 1.0 at tx2.
        '   tx3: fucntion level off at 1.0 until tx3, and then decline back to zero from t3 to tx4.
        '   tx4: no function past this temperture.
        If temp_air < tx1 Then
            t_trap = 0
        ElseIf temp_air < tx2 Then
            t_trap = (temp_air - tx1) / (tx2 - tx1)
        ElseIf temp_air < tx3 Then
            t_trap = 1
        Else
            t_trap = max(0, 1 - (temp_air - tx3) / (tx4 - tx3))
        End If
    End Function

	'-------------------------------------------------------------------
	'Purpose of this subroutine: to compute the average irradiation for sunlit and shaded leaves of the canopy
    '-------------------------------------------------------------------
Sub shading(ByVal i_hour As Integer)
        'INPUT: "lad" leaf area density (m2/m3), "rx" canopy radius (m), "ddx" and "ddy" dimenssions of the orchard on the x axe and y axe (m), "lai" leaf area index (m2/m2), "decr" solar declination, "pardr_h" and "pardf_h" direct and diffuse PAR
        'OUTPUT "iparsun_h" and "iparshade_h" PAR intercepted by the sunlit and shaded leaves, "laisun_h" and "laishade_h" area of sunlit and shaded leaves (m2/m2)
        Dim saa As Double
        Dim pardr As Single, pardf As Single
        Dim dTotShade As Single, apar As Single, apardir As Single, apardif As Single
        Dim iparsun As Single, iparshade As Single, laisun As Single, laishade As Single
        Dim por As Single, rdmax As Single, rdp As Single, fracciddx As Single, ratio_canopy As Single
        Dim phi As Single, gd As Single, sd As Single, xp As Single, tom As Single, dArea As Single
        Dim ctet As Single, hnoon As Single, rr As Single, ll As Single
        Dim hour_angle As Single, cosb As Single, stet As Single, f As Single
        Dim pardr1 As Single, f_dif As Single, pardr2 As Single, pardr3 As Single
        Dim middle_hour As Single, latitude As Single
        Dim j As Integer
        Const dTheta As Double = 0.157079632 'dP in Fortran code
        dTotShade = 0
        apar = 0
        apardir = 0
        apardif = 0
        iparsun = 0
        iparshade = 0
        laisun = 0
        laishade = 0
        ' Central hour of the period (h)
        middle_hour = (i_hour / n_period_day * 24) - delt / 2
        latitude = latitude_deg * pi / 180 'degrees to radiants
        pardr = pardr_h(i_hour) 'PAR direct on a horizontal surface
        pardf = pardf_h(i_hour) 'PAR diffuse on a horizontal surface
        por = ddx * ddy 'Surface of the orchard available with the tree (m2)
        rdmax = h_plants
        rdp = rx 'the smallest distance from the center of the ellipsoid it called semi-x axis
        ' lai / lad is canopy volume per m2 of ground, and multiplying by the plot area gives
        ' volume per tree.
        fracciddx = lai / lad * por 'Volume of the canopy
        ratio_canopy = ratio_rzrx
        groundcover = pi * rdp ^ 2 / por
        ' Midpoint integration over zenith angle in steps of pi/20, starting half a step in. The
        ' nine steps end at 17*pi/40.
        phi = 0.07853982
        For j = 1 To 9
            gd = Math.Sqrt((g00 ^ 2 - g90 ^ 2) * System.Math.Cos(phi) ^ 2 + g90 ^ 2)
            sd = Math.Sqrt(System.Math.Cos(phi) ^ 2 + ratio_canopy ^ 2 * System.Math.Sin(phi) ^ 2)
            xp = rdp * sd / System.Math.Cos(phi)
            tom = gd * lad * 1.5 * fracciddx / (pi * rdp ^ 2 * sd)
            ' Mean fraction of the beam passing through the crown. It tends to 1 as tom goes to 0
            ' and to 0 for dense crowns; tom must be nonzero.
            dArea = 2 * (1 - (1 + tom) * System.Math.Exp(-tom)) / tom ^ 2
            saa = Math.Sqrt(por) / 2 / xp
            ' When the shadow reaches past half the plot side it overlaps the neighbour's. hnoon
            ' is the circular segment beyond the edge, where light crosses two crowns, hence 1 -
            ' dArea^2. arccos(s) - s*sqrt(1-s^2) is the segment area over the radius squared.
            If (saa < 1) Then
                ctet = rdp ^ 2 * sd / System.Math.Cos(phi) * pi
                hnoon = rdp ^ 2 * sd / System.Math.Cos(phi) * (arccos(saa) - saa * Math.Sqrt(1 - saa ^ 2))
                rr = (ctet - 2 * hnoon) * (1 - dArea) + hnoon * (1 - dArea ^ 2)
            Else
                rr = rdp ^ 2 * sd / System.Math.Cos(phi) * pi * (1 - dArea)
            End If
            ' Shaded area cannot exceed the plot.
            rr = min(rr, por)
            ' Each zenith strip is weighted by sin(phi)*dTheta. After dividing by por, dTotShade
            ' is the fraction of diffuse PAR intercepted.
            ll = rr * System.Math.Sin(phi) * dTheta
            dTotShade = dTotShade + ll
            ll = 0
            phi = phi + dTheta
        Next

        dTotShade = dTotShade / por
		' 15 degrees per hour from solar noon. Example: 14.5 h gives 37.5 degrees.
		hour_angle = (middle_hour - 12) * 15 * pi / 180 'Hourly solar hour angle (rad)
        cosb = System.Math.Sin(latitude) * System.Math.Sin(decr) + System.Math.Cos(latitude) * System.Math.Cos(decr) * System.Math.Cos(hour_angle)
        ' With the sun at or below the horizon, all outputs are written as zero.
        If cosb > 0 Then
            'Calculate direct beam component
            stet = Math.Sqrt(1 - cosb ^ 2)
            phi = System.Math.Atan(stet / cosb)
            gd = Math.Sqrt((g00 ^ 2 - g90 ^ 2) * System.Math.Cos(phi) ^ 2 + g90 ^ 2)
            sd = Math.Sqrt(System.Math.Cos(phi) ^ 2 + ratio_canopy ^ 2 * System.Math.Sin(phi) ^ 2)
            xp = rdp * sd / System.Math.Cos(phi)
            tom = gd * lad * 1.5 * fracciddx / (pi * rdp ^ 2 * sd)
            dArea = 2 * (1 - (1 + tom) * System.Math.Exp(-tom)) / tom ^ 2
            saa = Math.Sqrt(por) / 2 / xp
            If (saa < 1) Then
                ctet = rdp ^ 2 * sd / System.Math.Cos(phi) * pi
                hnoon = rdp ^ 2 * sd / System.Math.Cos(phi) * (arccos(saa) - saa * Math.Sqrt(1 - saa ^ 2))
                rr = (ctet - 2 * hnoon) * (1 - dArea) + hnoon * (1 - dArea ^ 2)
            Else
                rr = rdp ^ 2 * sd / System.Math.Cos(phi) * pi * (1 - dArea)
            End If
            rr = min(rr, por)
            f = rr / por
            If pardr + pardf > 0 Then
                pardr1 = pardr + pardf
                f_dif = pardf / pardr1
                pardr2 = pardr1 * f_dif
                pardr3 = pardr1 * (1 - f_dif)
                apardif = dTotShade * pardr2
                apardir = f * pardr3
                apar = apardir + apardif
                'Leaf area of the sunlit and shadow parts
                laisun = f * System.Math.Cos(phi) / gd
                laishade = lai - laisun
                'Intercepted radiation in the sunlit and the shadow parts of the tree
                iparsun = apardir / laisun + apardif / lai
                iparsun = iparsun * 4.6667
                iparshade = apardif / lai
                iparshade = iparshade * 4.6667
            End If
        End If
        apardir_h(i_hour) = apardir
        apardif_h(i_hour) = apardif
        laisun_h(i_hour) = laisun
        laishade_h(i_hour) = laishade
        iparsun_h(i_hour) = iparsun
        iparshade_h(i_hour) = iparshade
    End Sub

    Public Sub shading_hedge_day()
        'This section computes the coefficients of the daily course of the PAR intercepted by a row plantation
        Dim clat As Double, blind As Double
        Dim as1 As Single, bs1 As Single, as2 As Single, bs2 As Single
        Dim ir_ew As Single, ir_ns As Single, solar_coef As Single, delta_day_q As Single
        Dim latitude As Single
        Dim rs As Single, par_s As Single, ph As Single, q_row As Single, delta_day_start As Single
        Dim pgh As Single
        Dim qs_day As Single, sum_total_d As Single, beta_w As Single, bp_w As Single, w1 As Single
        Dim wh_d As Single
        Dim alfa_w As Single, ll As Single, qs_day_ratio As Single
        Dim qt_day_c As Single
        Dim step_w_min As Single
        as1 = 1.22
        bs1 = 0.28
        as2 = 1.72
        bs2 = 0.94
        latitude = latitude_deg * pi / 180
        ' Intercepted fraction from canopy volume per area and leaf area density.
        pgh = 1 - System.Math.Exp(-(0.86 - 0.17 * lad) * v_per_area * lad)
        ir_ew = pgh * (as1 - bs1 * Math.Cos(latitude - decr))
        ir_ns = pgh * (as2 - bs2 * Math.Cos(latitude - decr))
        ' Weighted by orientation: 0 degrees uses only ir_ew, and 90 uses only ir_ns.
        qt_clear = ir_ew * Math.Cos(row_orien * pi / 180) ^ 2 + ir_ns * Math.Sin(row_orien * pi / 180) ^ 2

        par_s = 0.07 + 0.72 * ir_ew
        ph = 0.07 + 1.14 * ir_ns
        q_row = par_s * Math.Cos(row_orien * pi / 180) ^ 2 + ph * Math.Sin(row_orien * pi / 180) ^ 2
        ' Noon interception mixes 80% of the row-geometry value with 20% of pgh.
        q_noon = q_row * 0.8 + 0.2 * pgh

        solar_coef = 28.25625
        blind = Math.Cos(latitude) * Math.Cos(decr)
        clat = Math.Sin(latitude) * Math.Sin(decr)

        rs = 0.75 * rs_extra(latitude_deg, doy)

        qdir_day = qt_clear
        ' wh_d is the sunrise angle on a clock running from 0 at midnight to pi at noon. Example:
        ' 12 h of daylight give pi - pi/2 = pi/2.
        wh_d = (pi - daylength(latitude_deg, doy) / 2 * pi / 12)
        w1 = 0
        qt_day_c = 100
        delta_day_start = 100
        ' Searches w1 in steps of 0.02 rad for the curve whose cosine-weighted mean from sunrise
        ' to noon comes closest to qdir_day. The best w1 is kept in step_w_min.
        For w1 = 0.5 To (pi - 0.4) Step 0.02
            ' The quadratic alfa - ll*x + bp*x^2 equals 1 at x = w1 and falls to q_noon at x = pi
            ' with zero slope there, so it is symmetric about noon. Example: q_noon 0.4 and w1 1.5
            ' give beta_w 0.731 and bp_w 0.223.
            beta_w = (1 - q_noon) * 2 / (pi - w1)
            bp_w = (1 - q_noon) / (pi - w1) ^ 2
            alfa_w = 1 + beta_w * w1 + bp_w * w1 ^ 2
            ll = beta_w + 2 * w1 * bp_w
            If (w1 < wh_d) Then
                qs_day = clat * alfa_w * pi - clat * ll * pi ^ 2 / 2 + clat * bp_w * pi ^ 3 / 3 - blind * ll + blind * bp_w * 2 * pi -
                    clat * alfa_w * wh_d + clat * ll * wh_d ^ 2 / 2 - clat * bp_w * wh_d ^ 3 / 3 +
                    alfa_w * blind * Math.Sin(wh_d) - blind * ll * (wh_d * Math.Sin(wh_d) + Math.Cos(wh_d)) +
                    blind * bp_w * (wh_d ^ 2 * Math.Sin(wh_d) + 2 * wh_d * Math.Cos(wh_d) - 2 * Math.Sin(wh_d))
            Else
                qs_day = clat * (w1 - wh_d) + blind * (Math.Sin(wh_d) - Math.Sin(w1)) +
                    clat * alfa_w * pi - clat * ll * pi ^ 2 / 2 + clat * bp_w * pi ^ 3 / 3 - blind * ll + blind * bp_w * 2 * pi -
                    clat * alfa_w * w1 + clat * ll * w1 ^ 2 / 2 - clat * bp_w * w1 ^ 3 / 3 +
                    alfa_w * blind * Math.Sin(w1) - blind * ll * (w1 * Math.Sin(w1) + Math.Cos(w1)) +
                    blind * bp_w * (w1 ^ 2 * Math.Sin(w1) + 2 * w1 * Math.Cos(w1) - 2 * Math.Sin(w1))
            End If
            ' This is the integral of the sun's cosine from sunrise to noon, built from the same
            ' clat and blind terms. Dividing by it turns qs_day into a weighted mean fraction.
            sum_total_d = clat * (pi - wh_d) + blind * Math.Sin(wh_d)
            qs_day_ratio = qs_day / sum_total_d
            delta_day_q = Math.Abs(qdir_day - qs_day_ratio)
            If delta_day_q < qt_day_c Then
                qt_day_c = delta_day_q
                step_w_min = w1
            End If
        Next

        w1 = step_w_min
        'coefficients of the daily interception curve
        beta_w = (1 - q_noon) * 2 / (pi - w1)
        bp_l = (1 - q_noon) / (pi - w1) ^ 2
        alfa_l = 1 + beta_w * w1 + bp_l * w1 ^ 2
        beta_l = beta_w + 2 * w1 * bp_l
    End Sub

    Public Sub shading_hedge(ByVal i_hour As Integer)
        'OUTPUT "iparsun_h" and "iparshade_h" PAR intercepted by the sunlit and shaded leaves, "laisun_h" and "laishade_h" area of sunlit and shaded leaves (m2/m2)
        Dim pgh As Single, apar As Single, apardir As Single, apardif As Single
        Dim iparsun As Single, iparshade As Single, laisun As Single, laishade As Single
        Dim phi As Single, gd As Single, saa As Single, cosb As Single, stet As Single, hd As Single
        Dim pardr1 As Single, f_dif As Single, pardr2 As Single, pardr3 As Single
        Dim middle_hour As Single, latitude As Single, pardr As Single, pardf As Single
        pgh = 0
        apar = 0
        apardir = 0
        apardif = 0
        iparsun = 0
        iparshade = 0
        laisun = 0
        laishade = 0
        ' Central hour of the period (h)
        middle_hour = (i_hour / n_period_day * 24) - delt / 2
        latitude = latitude_deg * pi / 180 'degrees to radiants
        pardr = pardr_h(i_hour) 'PAR direct on a horizontal surface
        pardf = pardf_h(i_hour) 'PAR diffuse on a horizontal surface
        saa = (middle_hour - 12) * 15 * pi / 180 'Hourly solar hour angle (rad)
        cosb = Math.Sin(latitude) * Math.Sin(decr) + Math.Cos(latitude) * Math.Cos(decr) * Math.Cos(saa)
        If cosb > 0 Then
            'Calculate direct beam component
            pgh = 1 - System.Math.Exp(-(0.86 - 0.17 * lad) * v_per_area * lad)
            ' Time is converted to radians from midnight, so noon is x = pi, matching the fit in
            ' shading_hedge_day. The coefficients alfa_l, beta_l and bp_l come from that routine
            ' and must be set for the current day.
            hd = alfa_l - beta_l * (middle_hour * pi / 12) + bp_l * (middle_hour * pi / 12) ^ 2
            ' The curve exceeds 1 before w1 and after its mirror point, so it is clipped to a
            ' fraction.
            hd = limitar(hd, 0, 1)
            stet = Math.Sqrt(1 - cosb ^ 2)
            phi = System.Math.Atan(stet / cosb)
            gd = Math.Sqrt((g00 ^ 2 - g90 ^ 2) * System.Math.Cos(phi) ^ 2 + g90 ^ 2)
            If pardr + pardf > 0 Then
                pardr1 = pardr + pardf
                f_dif = pardf / pardr1
                pardr2 = pardr1 * f_dif
                pardr3 = pardr1 * (1 - f_dif)
                apardif = pgh * pardr2
                apardir = hd * pardr3
                apar = apardir + apardif
                laisun = hd * Math.Cos(phi) / gd
                laishade = lai - laisun
                iparsun = apardir / laisun + apardif / lai
                iparsun = iparsun * 4.6667
                iparshade = apardif / lai
                iparshade = iparshade * 4.6667
            End If
            ' Unlike shading, the hourly arrays are written only while the sun is up. Night
            ' entries keep whatever they held before.
            apardir_h(i_hour) = apardir
            apardif_h(i_hour) = apardif
            laisun_h(i_hour) = laisun
            laishade_h(i_hour) = laishade
            iparsun_h(i_hour) = iparsun
            iparshade_h(i_hour) = iparshade
        End If
    End Sub

	Public Sub radiacion(ByVal cenit As Single, ByVal s0d As Single, ByVal int_cos_tet_x As Single, ByRef pardr As Single, ByRef pardf As Single, ByRef nirdr As Single, ByRef nirdf As Single)

        Dim Diffuse As Single
        Dim rs As Single
        Dim rsh As Single
        Dim teta As Single, Rdp As Single, Rd0 As Single, Rd0t As Single, Rdir As Single
        Dim rs_par As Single, rx_par As Single, Rd As Single, Rd0t_par As Single, Rdif As Single
        Dim DiffuseOut As Single
        ' A zero solrad is replaced by 1, and stays so in the global, so that rsh / rs below never
        ' divides by zero.
        If (solrad = 0) Then
            solrad = 1
        End If
        rs = solrad * 1000000
        ' The diffuse share follows the clearness index rs / s0d and is continuous at 0.35 and
        ' nearly so at 0.75. s0d must be in J m-2 like rs. Example: a ratio of 0.5 gives rsh = 0.6
        ' * rs.
        If rs / s0d < 0.07 Then
            rsh = rs
        End If
        If ((rs / s0d < 0.35) And ((rs / s0d) >= 0.07)) Then
            rsh = rs * (1 - 2.3 * (rs / s0d - 0.07) ^ 2)
        End If
        If ((rs / s0d < 0.75) And ((rs / s0d) >= 0.35)) Then
            rsh = rs * (1.33 - 1.46 * rs / s0d)
        End If
        If rs / s0d >= 0.75 Then
            rsh = 0.23 * rs
        End If
        teta = cenit
        Rdp = rsh / (1 + (1 - (rsh / rs) ^ 2) * System.Math.Cos(teta) ^ 2 * (System.Math.Sin(teta)) ^ 3)
        ' 360 * doy * pi / 65700 equals 2 * pi * doy / 365, the earth-sun distance correction.
        Rd0 = 1370 * (1 + 0.033 * System.Math.Cos(360 * doy * pi / 65700)) * System.Math.Cos(cenit)
        ' The daily total is spread over the day in proportion to (1 + 0.4 cos)cos of the zenith,
        ' normalised by int_cos_tet.
        Rd0t = (1 + 0.4 * System.Math.Cos(cenit)) * System.Math.Cos(cenit) * rs / int_cos_tet_x
        Rdir = Rd0 * Rdp / s0d
        Diffuse = Rd0t - Rdir
        Diffuse = max(Diffuse, 0)
        ' The PAR share is taken as 0.45 of each shortwave term.
        rs_par = rs * 0.45
        rx_par = s0d * 0.45
        Rd = Rd0 * 0.45
        Rd0t_par = Rd0t * 0.45
        Rdif = rs_par * (1 + 0.3 * (1 - (rsh / rs) ^ 2)) * Rdp / rs
        pardf = Rd * Rdif / rx_par
        pardr = Rd0t_par - pardf
        pardr = max(pardr, 0)
        DiffuseOut = Rd0t - Rd0t_par
        nirdf = Rdir - pardf
        nirdr = Diffuse - pardr
    End Sub

	Public Sub radiacion_r(ByVal cenit As Single, ByVal s0d As Single, ByVal rs_hh As Single,
						   ByVal int_cos_tet_x As Single, ByRef pardr As Single, ByRef pardf As Single, ByRef nirdr As Single, ByRef nirdf As Single)

        Dim Diffuse As Single
        Dim rs As Single
        Dim rsh As Single
        Dim teta As Single, Rdp As Single, Rd0 As Single, Rd0t As Single, Rdir As Single
        Dim rs_par As Single, rx_par As Single, Rd As Single, Rd0t_par As Single, Rdif As Single
        Dim DiffuseOut As Single
        If (solrad = 0) Then
            solrad = 1
        End If
        rs = solrad * 1000000
        If rs / s0d < 0.07 Then
            rsh = rs
        End If
        If ((rs / s0d < 0.35) And ((rs / s0d) >= 0.07)) Then
            rsh = rs * (1 - 2.3 * (rs / s0d - 0.07) ^ 2)
        End If
        If ((rs / s0d < 0.75) And ((rs / s0d) >= 0.35)) Then
            rsh = rs * (1.33 - 1.46 * rs / s0d)
        End If
        If rs / s0d >= 0.75 Then
            rsh = 0.23 * rs
        End If
        teta = cenit
        Rdp = rsh / (1 + (1 - (rsh / rs) ^ 2) * System.Math.Cos(teta) ^ 2 * (System.Math.Sin(teta)) ^ 3)
        Rd0 = 1370 * (1 + 0.033 * System.Math.Cos(360 * doy * pi / 65700)) * System.Math.Cos(cenit)
        ' Same as radiacion, except that the period total is supplied in rs_hh instead of being
        ' derived from the daily total.
        Rd0t = rs_hh
        Rdir = Rd0 * Rdp / s0d
        Diffuse = Rd0t - Rdir
        Diffuse = max(Diffuse, 0)
        rs_par = rs * 0.45
        rx_par = s0d * 0.45
        Rd = Rd0 * 0.45
        Rd0t_par = Rd0t * 0.45
        Rdif = rs_par * (1 + 0.3 * (1 - (rsh / rs) ^ 2)) * Rdp / rs
        pardf = Rd * Rdif / rx_par
        pardr = Rd0t_par - pardf
        pardr = max(pardr, 0)
        DiffuseOut = Rd0t - Rd0t_par
        nirdf = Rdir - pardf
        nirdr = Diffuse - pardr
    End Sub

    Public Function declination(ByVal latitude_deg As Single, ByVal day As Integer) As Single
        Dim xday As Single, xd2 As Single, xd3 As Single
        Dim latitude As Single
        'purpose: calculate the daily declination angle in radians
        '(based on a fourier series fit to the year 1962)
        'input:
        '   pi: pi = 3.14159
        '   latidude_deg: latitude of the site in degrees (north is negative). It must define according to the orchard location
        '   day: day of year (january 1 is day 1)
        latitude = latitude_deg * pi / 180 'degrees to radiants
        ' Day 1 gives xday 0 and a declination of about -0.402 rad.
        xday = 2 * pi * (day - 1) / 365
        xd2 = 2 * xday
        xd3 = 3 * xday
        declination = 0.006918 - 0.399912 * System.Math.Cos(xday) + 0.070257 * System.Math.Sin(xday) - 0.006758 * System.Math.Cos(xd2) +
            0.000907 * System.Math.Sin(xd2) - 0.002697 * System.Math.Cos(xd3) + 0.00148 * System.Math.Sin(xd3)

    End Function

	Public Function daylength(ByVal latitude_deg As Single, ByVal day As Integer) As Single

        'Purpose: given latitude and day of the year, return hours of daylight
        '        latitude must be in degrees, with northern hemisphere latitudes as negative values. In other
        '        words, humboldt bay would be -40 degrees latitude.

        Dim latitude As Single, daylght_p As Single, xds As Single, cos_decl_lat As Single
        ' Sets the global decr as a side effect, as do int_cos_tet, rs_extra and cos_theta_noon.
        decr = declination(latitude_deg, day)
        latitude = latitude_deg * pi / 180 'degrees to radiants
        daylght_p = 0
        cos_decl_lat = Math.Sqrt((1 - Math.Sin(decr) ^ 2) * (1 - Math.Sin(latitude) ^ 2))
        xds = -Math.Sin(decr) * Math.Sin(latitude) / cos_decl_lat
        ' xds is the cosine of the half-day hour angle: xds >= 1 leaves 0 h, xds <= -1 gives 24 h,
        ' and xds = 0 gives 12 h. Days exceed 12 h when latitude and declination have the same
        ' sign.
        If ((xds - 1) < 0) Then
            If (xds < 0) Then
                daylght_p = 24
                If ((xds + 1) > 0) Then
                    ' Both branches amount to 7.63994 * arccos(xds). The 24 offset makes up for
                    ' the negative arctangent when xds is negative.
                    daylght_p = daylght_p + 7.63994 * Math.Atan(Math.Sqrt(1 - xds * xds) / xds)
                End If
            Else
                If (xds = 0) Then
                    daylght_p = 12
                Else
                    daylght_p = daylght_p + 7.63994 * Math.Atan(Math.Sqrt(1 - xds * xds) / xds)
                End If
            End If
        End If
        daylength = daylght_p
    End Function

    Function rate_daylength(ByVal latitude_deg As Single, ByVal day As Integer) As Single
        Dim t0 As Single, t1 As Single
        'purpose: compute day to day rate of change in daylength
        t0 = daylength(latitude_deg, day - 1)
        t1 = daylength(latitude_deg, day + 1)
        ' Central difference over two days, in hours per day.
        rate_daylength = (t1 - t0) / 2
    End Function

    Function int_cos_tet(ByVal latitude_deg As Single, ByVal day As Integer) As Single
        Dim clat As Single, olat As Single, blind As Single, hhood As Single
        Dim dirsum As Single, temp1 As Single, temp2 As Single, var_ds As Single
        Dim latitude As Single, var_ar As Single
        'purpose: to compute integral of cos(teta)*dt during daylight hours.
        '(special calculation for 24h crops is included)

        'input: latitude_deg: latitude of the side
        '   decr=declination angle calculated based on the day of the year
        '   pi: pi number

        ' use of clat is for caluculating integral of
        ' cos(teta)*dt during daylight hours.
        decr = declination(latitude_deg, day)
        latitude = latitude_deg * pi / 180
        clat = Math.Sin(latitude) * Math.Sin(decr)
        olat = clat * clat
        blind = Math.Cos(latitude) * Math.Cos(decr)
        co2 = blind * blind

        dirsum = dayl * (clat + 0.4 * (olat + 0.5 * co2))

        ' temp1:  an approximation to the integral over
        '   [0,2pi] of cos(teta) dt = temp1 (temp1 is really from pi/2 to 3 pi/2 and
        '   deals with 24 hour crops.
        ' see campbell's text for the explantion of the whole section.
        temp1 = 1 + 0.6 * clat
        var_ar = Math.Tan(latitude) * Math.Tan(decr)
        temp2 = var_ar * var_ar
        var_ds = Math.Sqrt(1 - temp2)
        hhood = 24 * blind * temp1 * var_ds / pi
        ' Hours times 3600 gives seconds. dayl must already hold the day length for this day.
        int_cos_tet = 3600 * (dirsum + hhood)
    End Function

    Public Function rs_extra(ByVal latitude_deg As Single, ByVal day As Integer) As Single

        Dim latitude As Single, gamma As Single, xds As Single, w1 As Single, csw1 As Single, axds As Single
        Dim Rs1 As Single, local_time As Single
        ' purpose: compute daily total radiation (mj m-2 d-1), by integration, on day of the
        ' year.

        decr = declination(latitude_deg, day)
        ' input:   decr: declination (in radians)
        '   latitude_deg: latitude of the side (degrees, south is negative)
        '   day: of year (january 1 is day 1)

        ' solar constant (w m-2) = xsc (the current value is an annual avg.)
        xs0d = 0 'total daily radiation above atmosphere (mj m-2)
        latitude = latitude_deg * pi / 180
        gamma = 360 * day * pi / 65700

        ' Steps of delt through the day.
        For local_time = delt / 2 To 24 - delt / 2 Step delt 'current local time
            w1 = (local_time + delt / 2.0 - 12) * 15 * pi / 180

            ' compute sine of solar elevation angle
            csw1 = System.Math.Sin(latitude) * System.Math.Sin(decr) + System.Math.Cos(latitude) * System.Math.Cos(decr) * System.Math.Cos(w1)
            ' w1 : hour angle in radian at current local time (angle between the
            ' earth-sun line and its projection onto the earth's equatorial
            ' plane). w1 is zero at noon.

            ' include effect of the angle of sun's rays on radiation intensity
            axds = Math.Sqrt(1 - csw1 ^ 2)
            ' xds is negative when csw1 is negative, so periods with the sun below the horizon are
            ' skipped.
            xds = Math.Atan(axds / csw1)
            ' if the sun is below the horizon, set intensity to zero
            If (xds <= 0) Then
            Else
                ' include effect of the earth-sun distance on radiation intensity
                Rs1 = 1370 * (1 + 0.033 * System.Math.Cos(gamma)) * System.Math.Cos(xds)
                ' W m-2 times the seconds in the step gives J m-2, which is divided by 1e6 at the
                ' end for MJ m-2.
                xs0d = xs0d + Rs1 * 3600.0 * delt
            End If
        Next local_time
        rs_extra = xs0d / 1000000
    End Function
    Public Function cos_theta_noon(ByVal latitude_deg As Single, ByVal day As Integer) As Single
        Dim latitude As Single
        decr = declination(latitude_deg, day)
        latitude = latitude_deg * pi / 180 'degrees to radiants

        ' Equals cos(latitude - decr), the zenith cosine at solar noon.
        cos_theta_noon = Math.Sin(latitude) * Math.Sin(decr) + Math.Cos(latitude) * Math.Cos(decr)
    End Function

End Module
