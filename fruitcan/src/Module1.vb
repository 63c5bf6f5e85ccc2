' Holds the shared state of an orchard simulation: scalar parameters, running totals, per-layer
' soil and root arrays, fixed-size tables and keyed dictionaries of settings and dated events.
' Because the members are declared in a Module, each one is Shared and Public, so every part of
' the program reads and writes the same single copy. Values persist for the life of the process
' unless code resets them. No starting values are assigned except the dictionaries, which are
' created empty. Numbers therefore begin at zero, Dates at 1/1/0001, Booleans at False and Strings
' at Nothing.
Partial Module Module1


    ''' <summary>
    ''' pi is a Double field, not a constant, so it reads 0 until assigned, and anything computed
    ''' from it before then comes out as zero.
    ''' </summary>
    Public pi As Double
    ''' <summary>
    ''' In a VB declaration list a trailing As clause types every preceding name that lacks its own,
    ''' so all four names here are Integer. The same rule sets the types on the lines below.
    ''' </summary>
    Public doy, calendar_year, i_year, i_date_thinning As Integer
    Public n_year_init, iyearsim, n_days_year As Integer
    ''' <summary>
    ''' Mixed list: data_per_day is Integer, while delt, wstem_dead, tcan and biomass_grass are
    ''' Single.
    ''' </summary>
    Public data_per_day As Integer, delt As Single, wstem_dead As Single, tcan As Single, biomass_grass As Single
    Public biomass_grass_dead, root_grass_dead As Single
    Public tt_after_herbicide As Single
    Public sum_n_hours_below_threshold, seasonal_dm, n_fruit_h As Single
    Public f_stage, v_stage As Integer
    Public tt_start_leaf, tt_end_leaf, tt_leaf_fall, tt_leaf_aging, root_depth, cum_cp, p_trh_1, p_trh_2_int, p_trh_2_slo As Single
    Public top, g00, g90, wind_medio, lai_max, lad_max As Single
    ''' <summary>
    ''' All seven names are Date. An unset one holds Date.MinValue (1/1/0001), which compares
    ''' earlier than any real date.
    ''' </summary>
    Public date_start As Date, date_end As Date, xdate As Date, xdatem1, date_harvest, date_thinning, date_pruning As Date
    Public i_option_co2, doy_start, doy_end_year As Integer

    'year params
    Public i_year_start, tt_after_chilling, n_year, end_season_day, end_season_month As Integer

    'respiration parameters
    Public r_ref_leaf, beta_leaf, r_ref_fine_root, beta_fine_root, r_ref_stem, beta_stem, r_ref_branch, beta_branch, r_ref_fruit, beta_fruit As Single
    Public ep_day_tuzet, pc_harvest, leaf_fall_annual, rm_f, wfrootst_init, gross_phot_fruit, chilling_factor, chilling_factor_fruit As Single
    Public leafsenes, lai_static, r_fruit, lai_after_pruning As Single
    Public n_fruit_previous, single_fruit_mass, n_fruit_max_previous, n_fruit_max, n_fruit As Single
    Public cum_biomass, emedio As Single
    Public irrig_int, n_duration, frac_supply, fixed_depth As Single
    Public groundcover, rue_fruit, harvest_index, wue_b_ep, wue_yield_et, biomass As Single
    Public resp_g_above, resp_g_below, resp_g, resp_h, co2_flux_chamber, co2_flux_soil, co2_flux_eddy As Single
    Public c_reserve_gluc_crit, t_factor_nfruit, co2_gross As Single
    Public xstage As Single, above_biomass_0 As Single, below_biomass_0 As Single
    Public sum_glucose_use As Single, w_factor_nfruit As Single, theta_sat As Single
    Public ratio_dry_fresh, ratio_oil_dry, rate_death_leaf, rate_death_stem, rate_death_branch, rate_death_croots, ci, fraction_pruning, interval_pruning, psi_soil_mean_temp, pruning_residues As Single
    Public leaf_fall, leaf_fall_frost, sum_le_plant, water_supply_factor, sum_grofrt, sum_chill_hours, p1f_hours, t_thresh, growth_below, sumdtt_stage5, n_hours_below As Single
    Public sum_n_hours_below, gs, r5m, c_tree_biomass, hi, hi_max, pruning_wood, c_reserve_gluc_0, laisun_prev, laishade_prev, leaf_thick As Single
    Public par_interc_day, yield, yield_fresh, yield_oil As Single, leaf_mass_cut, wood_mass_cut As Single
    Public tmax, tmin, decr, cp_required, tt_budbreak As Single, tt_flower_start As Single
    Public tt_flower_end As Single, tt_fruit_start As Single, tt_fruit_end As Single

    'flags
    Public i_option_phenol, i_option_irrig, i_option_drip, i_option_sched, i_option_grass, i_option_tillage, i_option_canopy_cond, i_option_rlv, i_option_carbon, i_option_burn, i_option_dynamic, i_option_drainage, n_period_day, doy_start_spring, i_code_chill, n_year_1, age_start As Integer
    Public jstage_v, jstage_f, i_start_irrig, i_end_irrig, i_date_harvest, i_date_pruning, date_start_grass, date_end_grass As Integer

    'Grass
    Public sum_tt_grass, root_depth_grass, root_depth_grass_max, net_phot_grass, lai_grass, sum_ep_grass, ep_grass, tbase_grass, factor_grass As Single
    Public swf1, swf2, a1_grass, a2_grass, a3_grass, zgrfac, lai_grass_green, lai_grass_senesc, initial_grass_biomass As Single
    Public tt_grass_effective_emergence, tt_grass_growth_end, tt_grass_senes_start, tt_grass_senes_end, sumdtt As Single
    Public swdf1, swdf2, frac_area_wet, frac_area_wet_root_max, frac_area_wet_before, e_soil, total_sw_start, total_sw_end As Single

    'tree biomass variables
    Public tree_volume As Single
    Public resp_m, resp_m_above, resp_m_below, sum_input_glucose, sum_output_glucose As Single
    Public sum_input_glucose_init, c_reserve_gluc, rate_c_reserve_gluc, delta_c_reserve_gluc As Single

    'simulation
    Public daily_absorbed_par, ga_day, e_plant_surface As Single
    Public et, grofrt, gross_phot As Single
    Public gross_phot_pot, c_supply_gluc As Single
    Public soil_depth, sum_et0, sum_et, sum_e_soil, sum_ep_tree, sum_ep_tree_max, sum_rain_interc As Single
    Public sum_rain, sum_drainage, sum_irrigation, sum_runoff, sum_interc_par, runoftot, prei As Single
    Public rain As Single, draintot, ep_tree As Single, water_on_tree As Single

    'tree water parameters
    Public qd, wleaf, wstem, wcroots, wfrootst, wbranch, wfruit, k_root_leaf_specific As Single
    Public et0pm, et0pf, t_base, growth_above, wwood, lai As Single

    'tree growth parameters
    Public yield_hi, yield_fresh_hi As Single

    'photosynthesis and growth parameters
    Public kr, kd, dc, kt, th, tl, gcm, rs50, q10_resp As Single
    Public coef_rm_leaf, coef_rm_fine_root, coef_rm_wood, coef_rm_branch As Single, coef_rm_fruit As Single
    Public ratio_dm_gl_fruit As Single
    Public ratio_dm_gl_stem, ratio_dm_gl_leaf, ratio_dm_gl_fine_root, ratio_dm_gl_branch, specific_root_length, pc_g_leaf As Single
    Public pc_g_fine_root, pc_g_stem, pc_g_root, pc_g_branch, rueg, fraction_c_fruit_max, coef_exp_root, root_depth_per_gdd, pc_g_fruit_med As Single

    'ecophysiological parameters
    Public abi, ladmax, ladmin, coef_lad_rz, fraction_b_fruit_max, coef_a_lad_vu, coef_b_lad_vu, v_per_area, teta_f, alfa_f As Single
    Public ckc_f, delhkc_f, cko_f, delhko_f, ctes_f, delhtes_f, cvcx_f, delhvcx_f, cjx_f, delhjx_f, crd_f, delhrd_f As Single
    Public d0_f, gs0_f, m_f As Single

    'carbon-decomposition model
    Public c_pool_labile_total, c_pool_resistant_total, c_pool_stable_total, fraction_lignin_leaf, q10_dec, t_ref_dec As Single
    Public bdf_decomp, sw_crit_decomp, f_decomp_sw_min, f_decomp_sw_max, coef_decomp_labile_max, coef_decomp_resistant_max As Single
    Public coef_decomp_stable_max, fraction_lignin_root As Single

    'initial values
    Public wbranch_active, wbranch_dead, wcroots_active, wcroots_dead, senescence_fr_total, gwroots, gwleaf, gwcroots As Single
    Public gwstem, gwbranch, gwfruit As Single, fruit_gluc_demand, gcleaf, gccroots, gcstem, gcbranch As Single

    'soil water parameters
    Public salb, u_e, swcon, alfae, rwumx, cumdep, sum_wfrootst_init, wfroots_init, sum_et_last_irrig, riego As Single
    Public ep_tree_max, precip_soil As Single

    'leaf area and rooting parameters
    Public pruning_fraction, amount, xs0d, rext, solrad, gc_tree, rx As Single

    Public frac_area_grass, cum_ecr, cn1, cn2, cn3, latitude_deg, altitude, ddx, ddy, ca, wcroots0 As Single
    Public dayl, sla, rue_veg, fruit_growth_rate_max, area_single_leaf, ratio_flowers_nodes, ratio_fruits_flowers As Single
    Public coef_alternate, nls, diamvessel, densvessel As Single, fwat, theta_sun, theta_sun_pot As Single, theta_shade As Single
    Public theta_shade_pot, sum_apardir, sum_apardif, vpd, lai_part, alfax, g0p, mp, psileaf, evap, psi_tuzet, sf_tuzet, tair, co2 As Single
    Public psi_soil_mean, r_total, sum_an_daytime, sum_ep_daytime, alfa_int, beta_int, delta_int As Single
    Public rm_leaf, rm_shoot, rm_branch, rm_croot, rm_froot, rm_fruit, sumttr, ttr, psi_leaf_sun_min As Single
    Public total_root_length, rd As Single
    Public n_flowers_max As Integer, n_flowers As Integer
    Public n_fruit_after_thinning As Integer, doy_thinning As Integer, code_post As Integer, start_day_of_month As Integer
    ''' <summary>
    ''' start_fall_day and start_spring_day are Integer; rue_glucose_max through pollen_fraction are
    ''' Single.
    ''' </summary>
    Public start_fall_day, start_spring_day As Integer, rue_glucose_max, t01, t02, ratio_flowers_lai As Single, pollen_fraction As Single
    Public ep_far, zinterep, zxip As Single, ystage As Single, factor_aging, tree_vol_ap As Single, lad_ap As Single, alfa_l As Single, beta_l, bp_l As Single, h_plants As Single
    Public ratio_rzrx As Single, lad As Single, cp_season As Single, sumdttf, sumdttfa, sumdttfs As Single, dttf As Single, row_orien As Single
    Public t_l, q_noon, h_void As Single, qdir_day As Single, qt_clear As Single, sum_nee, sum_gross_phot, sum_resp_m, sum_resp_g, sum_resp_h, patm As Single, sum_net_phot_grass As Single
    Public tree_vol_ap_percent As Single, beta1 As Single, beta2 As Single, vpd_dayt As Single, f_fruit_after_thinning As Single
    Public tillage_depth As Single
    Public harvest_percent, lad_ap_percent As Single
    Public ratio_kernel_dry, fraction_drop As Single
    Public age As Integer, n_zones As Integer, i_soilh, jstage, kstage As Integer
    ''' <summary>
    ''' Every name here is Integer, including age_start_flowering and rstage after the last As
    ''' clause.
    ''' </summary>
    Public n_layer, n_last_irrig, nfalta, nws, nbs As Integer, nlss, nlsi As Integer, age_start_flowering, rstage As Integer
    ''' <summary>
    ''' These two are Double while most quantities are Single. Mixed arithmetic widens to Double,
    ''' and storing the result back into a Single narrows it.
    ''' </summary>
    Public root_diameter As Double, ratio_r_root_length As Double

    ''' <summary>
    ''' String fields start as Nothing, so calling an instance method such as Trim on one before it
    ''' is assigned throws NullReferenceException.
    ''' </summary>
    Public work_dir, run_name As String
    Public weather_file, soil_file, cultivar_name, strcommand As String
    Public dirfile As String, code_output As String
    Public name_species, mydir, orchard_type, work_dir_complete As String
    ''' <summary>
    ''' All three Booleans start False.
    ''' </summary>
    Public grass_exist, herbicide_kill, fall As Boolean
    Public lai_max_prev, lai_max_prev_0 As Single, frac_wet_prog As Single
    Public tx_frost_bloom, t0_frost_bloom, tx_frost_bud As Single, t0_frost_bud As Single
    Public tx_frost_leaf, t0_frost_leaf As Single
    Public tt_herbicide_kill, sen_herbicide_per_tt As Single
    Public ry, rz As Single
    Public total_tree_biomass, total_tree_biomass_a, deltab As Single
    Public percent_pollination_level As Single
    Public t1_pollen, t2_pollen, t3_pollen, t4_pollen, wind_pollen, RH_high_pollen, RH_low_pollen, cloud_pollen As Single, n_hours_pollen As Single
    Public ffile As String
    Public bloom_date As Date, n_days_bloom As Integer, n_days_ok As Integer
    Public n_hours_below_parameter As Integer
    Public n_frost, n_mild_frost, n_severe_frost As Integer, n_frost_bb, n_mild_frost_bb, n_severe_frost_bb As Integer
    Public n_heat, n_mild_heat, n_severe_heat As Integer
    Public swf_flower_sum As Single, sumdtt_leaf_out As Single
    Public flower_status As Boolean

    ''' <summary>
    ''' A VB bound of 366 gives 367 slots, indices 0 to 366, so an index of 366 is valid without an
    ''' offset.
    ''' </summary>
    Public i_code_irrig(366) As Integer
    ''' <summary>
    ''' Both arrays are 151 by 9 (indices 0..150 and 0..8). Each cell holds Date.MinValue until
    ''' written.
    ''' </summary>
    Public fstage(150, 8) As Date, vstage(150, 8) As Date
    Public jstage_fixed(366) As Integer

    ''' <summary>
    ''' Sixteen String-to-String tables, each created empty when the module initializes. The default
    ''' comparer is ordinal and case-sensitive, so a lookup must match the stored key exactly. The
    ''' indexer throws KeyNotFoundException for a missing key, while TryGetValue does not. Values
    ''' are strings, so numeric settings must be parsed before use.
    ''' </summary>
    Public phenology_data As New Dictionary(Of String, String)
    Public irrig_plan_data As New Dictionary(Of String, String)
    Public respiration_data As New Dictionary(Of String, String)
    Public partition_data As New Dictionary(Of String, String)
    Public yield_data As New Dictionary(Of String, String)
    Public tree_growth_data As New Dictionary(Of String, String)
    Public farq_data As New Dictionary(Of String, String)
    Public tree_initial_data As New Dictionary(Of String, String)
    Public parameters_decomposition_data As New Dictionary(Of String, String)
    Public orchard_data As New Dictionary(Of String, String)
    Public pollinator_data As New Dictionary(Of String, String)
    Public management_data As New Dictionary(Of String, String)
    Public simulation_data As New Dictionary(Of String, String)
    Public eco_data As New Dictionary(Of String, String)
    Public input_options_data As New Dictionary(Of String, String)
    Public rwu_data As New Dictionary(Of String, String)

    ''' <summary>
    ''' The bounds give 11, 21 and 6 slots respectively.
    ''' </summary>
    Public sumdtt_fstage(10), sumdtt_vstage(20), actual_leaf_growth(5) As Single
    ''' <summary>
    ''' bd has 31 slots, the same 0..30 range as dlayr, ksat and the other per-layer arrays.
    ''' frac_area has 4 slots, matching the 0..3 second index of the two-dimensional soil arrays.
    ''' </summary>
    Public bd(30), frac_area(3) As Single
    Public idrsw(3) As Integer
    Public i_date_jstage(150, 5) As Integer
    Public df(6) As Integer
    Public ksat(30), b_soil(30), psi_e(30) As Single
    ''' <summary>
    ''' Each of these arrays is 31 by 4, first index 0..30 and second 0..3, for 124 cells.
    ''' </summary>
    Public grofra(30, 3), wfroots(30, 3), grofr(30, 3) As Single
    Public es_pot(3), es_act(3) As Single
    Public ph(30), clay(30) As Single
    ''' <summary>
    ''' Eight parallel Single series of 145 slots each (indices 0..144). The same index addresses
    ''' corresponding entries in every series, so they are meant to be read and written with one
    ''' shared index.
    ''' </summary>
    Public tair_h(144), rs_h(144), e_h(144), u2_h(144), pardr_h(144), pardf_h(144), nirdr_h(144), nirdf_h(144) As Single
    Public apardir_h(144), apardif_h(144), laisun_h(144), laishade_h(144), iparsun_h(144), iparshade_h(144) As Single
    Public t_card_rue(4) As Single, px(6) As Single
    ''' <summary>
    ''' Mixed line, all Single. The (3) arrays have 4 slots, the (30, 3) pools are 31 by 4, and
    ''' grolf, gro_branch, gro_stem and gro_croots have 11 slots each.
    ''' </summary>
    Public rate_runoff(3), rate_drainage(3), senescence_fr(30, 3), turnover_fr(30, 3), c_pool_labile(30, 3), c_pool_resistant(30, 3), c_pool_stable(30, 3) As Single, grolf(10), gro_branch(10), gro_stem(10), gro_croots(10) As Single
    Public dlayr(30), ll(30), dul(30), sat(30), wf(30), swc(30, 3) As Single, rlv(30, 3), rlv_init(30, 3), wfroots_init_cell(30, 3) As Single
    ''' <summary>
    ''' Each array is 151 by 367 (indices 0..150 and 0..366), the same bounds as i_harvest and
    ''' i_tillage, or 55,417 Singles per array.
    ''' </summary>
    Public fw_x(150, 366) As Single, irrig_x(150, 366) As Single
    Public flux(30, 3), f_interface(30, 3), r_radial(30, 3), theta_s(30), theta_r(30), alfa_v(30), n_v(30) As Single
    Public fraction_uptake(30, 3) As Single
    ''' <summary>
    ''' Although prefixed i_, these four arrays are Single, so any integer code stored in them is
    ''' read back as a floating-point value.
    ''' </summary>
    Public i_harvest(150, 366), i_thinning(150, 366), i_pruning(150, 366), i_mowing(150, 366) As Single
    Public code_zone(3) As Integer
    ''' <summary>
    ''' i_tillage shares the 151 by 367 bounds of the arrays above but is Integer, and code_grass
    ''' shares the 0..366 range of i_code_irrig.
    ''' </summary>
    Public i_tillage(150, 366) As Integer, code_grass(366) As Integer
    Public i_phen_start(60, 6), i_code_output(12) As Integer
    ''' <summary>
    ''' All five are Double, the four matrices included, because the trailing As Double types every
    ''' name in the list.
    ''' </summary>
    Public rwu(30, 3), psi_soil(30, 3), r_soil_root(30, 3), k(30, 3) As Double, swtot(3) As Double

    ''' <summary>
    ''' Date keys compare the full value, time of day included, so a key stored with a non-midnight
    ''' time will not match a lookup by date alone. Add throws ArgumentException on a repeated date,
    ''' while assigning through the indexer overwrites the entry. Each date here maps to a
    ''' Hashtable, whose values are untyped and need casting when read.
    ''' </summary>
    Public meteo_dict As New Dictionary(Of Date, Hashtable)
    Public prun_dict As New Dictionary(Of Date, String)
    Public harvest_dict As New Dictionary(Of Date, String)
    Public thinning_dict As New Dictionary(Of Date, String)
    Public pruning_dict As New Dictionary(Of Date, String)
    Public pruning_out As New Dictionary(Of Date, Single)
    ''' <summary>
    ''' grass_data is the only String-keyed table whose values are already Single, so its entries
    ''' need no parsing.
    ''' </summary>
    Public grass_data As New Dictionary(Of String, Single)
    Public tillage_dict As New Dictionary(Of Date, String)
    Public grass_dates_dict As New Dictionary(Of Date, String)
    ''' <summary>
    ''' Like meteo_dict, harvest_out holds an untyped Hashtable per date, so its values need casting
    ''' when read.
    ''' </summary>
    Public harvest_out As New Dictionary(Of Date, Hashtable)
    ''' <summary>
    ''' irrigation_schedule also stores a Hashtable per date, while irrig_depth and irrig_fwet below
    ''' store a single Single per date.
    ''' </summary>
    Public irrigation_schedule As New Dictionary(Of Date, Hashtable)
    ''' <summary>
    ''' irrig_depth and irrig_fwet are separate tables, so a date present in one need not be present
    ''' in the other. Look up each table on its own before reading it.
    ''' </summary>
    Public irrig_depth As New Dictionary(Of Date, Single)
    Public irrig_fwet As New Dictionary(Of Date, Single)

End Module
