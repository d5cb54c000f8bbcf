Imports CommonTools.GlobalVariables.SingleManager

Public Module GeoFunction
    ''' <summary>
    ''' INPUT : la hauteur du soleil, le rayonnement global
    ''' OUTPUT : le taux de diffus calculé à partir du modèle 1
    ''' </summary>
    ''' <remarks>CreatedDate 2012</remarks>
    Public Function Tauxdiffus_model_1(Sunheight As Single, mRadiation As Single) As Single
        If (Sunheight < 3.25F) Then Sunheight = 3.25F

        If Sunheight < 10 Then Return 1
        Return 2.553F * singlePower(Sunheight, -0.803F)
    End Function

    ''' <summary>
    ''' INPUT : la hauteur du soleil, le rayonnement global
    ''' OUTPUT : le taux de diffus calculé à partir du modèle 2
    ''' </summary>
    ''' <remarks>CreatedDate 2012</remarks>
    Public Function Tauxdiffus_model_2(Sunheight As Single, mRadiation As Single) As Single
        Return 1.48F - 0.199F * singleLOG(mRadiation)
    End Function


    ''' <summary>
    ''' INPUT : l'heure, l'inclinaison du panel, la hauteur du soleil
    ''' OUTPUT : le taux de diffus calculé à partir du modèle 3
    ''' </summary>
    ''' <remarks>CreatedDate 2012</remarks>
    Public Function Tauxdiffus_model_3(mHourNumber As Single, inclinaison As Single, sunheight As Single) As Single
        Dim diffus_mean As Single = 0.3
        Select Case CInt(mHourNumber)
            Case 7
                diffus_mean = 0.9
            Case 8
                diffus_mean = 0.8
            Case 9
                diffus_mean = 0.6
            Case 10
                diffus_mean = 0.5
            Case 11
                diffus_mean = 0.5
            Case 12
                diffus_mean = 0.4
            Case 13
                diffus_mean = 0.4
            Case 14
                diffus_mean = 0.4
            Case 15
                diffus_mean = 0.4
            Case 16
                diffus_mean = 0.45
            Case 17
                diffus_mean = 0.5
            Case 18
                diffus_mean = 0.55
            Case 19
                diffus_mean = 0.6
            Case 20
                diffus_mean = 0.7
        End Select

        Return diffus_mean
    End Function


    ''' <summary>
    ''' INPUT : MEAN_radiation réellement mesuré et mean_radiation théorique
    ''' OUTPUT : Le facteur de correction du beam_radiation théorique
    ''' </summary>
    ''' <remarks>CreatedDate 2012</remarks>
    Public Function RadiationDirecteTheoriquePanel(mFactor As Single, mRadiation As Single) As Single
        Return mRadiation * mFactor
    End Function

    ''' <summary>
    ''' INPUT : la CI du panel par rapport à celui de la station, le taux de diffus, le rayonnement direct panel à
    ''' OUTPUT : le rayonnement direct attendu pour un panel donné
    ''' </summary>
    ''' <remarks>CreatedDate 2011</remarks>
    Public Function RadiationDirectePanel(mCIStation As Single, mCIPanel As Single, mTauxdiffus As Single, mRadiation As Single) As Single
        Return ((1 - mTauxdiffus) * mRadiation * mCIPanel) / mCIStation
    End Function

    ''' <summary>
    ''' INPUT : le rayonnement global et le taux diffus d'un panel
    ''' OUTPUT : le rayonnement diffus de ce panel
    ''' </summary>
    ''' <remarks>CreatedDate 2012</remarks>
    Public Function RadiationDiffuse(mTauxDiffus As Single, mRadiation As Single) As Single
        Return mRadiation * mTauxDiffus
    End Function

    ''' <summary>
    ''' INPUT : l'inclinaison du panel et la hauteur du soleil
    ''' OUTPUT : calcul du rayonnement diffus arrivant sur le panel
    ''' </summary>
    ''' <remarks>CreatedDate 2012</remarks>
    Public Function RadiationDiffuseTheorique(Inclinaison As Single, Sunheight As Single) As Single
        If (Sunheight < 0) Then Sunheight = 0

        Return 125 * singlePower(singleSIN(Sunheight), 0.4F) * ((1 + singleCOS(Inclinaison)) / 2) + 211.86F * singlePower(singleSIN(Sunheight), 1.22F) * ((1 - singleCOS(Inclinaison)) / 2)
    End Function

    ''' <summary>
    ''' INPUT : la date et l'heure
    ''' OUTPUT : le direct extra terrestre
    ''' </summary>
    ''' <remarks>CreatedDate 2012</remarks>
    Public Function Esol(DayNumber As Integer) As Single
        Return 1367 * (1 + 0.0334F * singleCOS((singlePI / 180) * 360 * (DayNumber - 2.7206F) / 365.25F))
    End Function


    ''' <summary>
    ''' INPUT : la date et l'heure
    ''' OUTPUT : le rayonnement global théorique en fonction de la hauteur du soleil et de l'altitude
    ''' </summary>
    ''' <remarks>CreatedDate 2012</remarks>
    Public Function RadiationDirecteTheorique(Altitude As Single, Daynumber As Integer, Sunheight As Single, Temperature As Single, Optional ByVal Batm As Single = 0.1F) As Single
        'Puissance incidente
        'Correction en fonction du jour julien
        If (Sunheight < 0) Then Sunheight = 0

        Dim Esol_amp As Single = 1367 * (1 + 0.0334F * singleCOS((singlePI / 180) * 360 * (Daynumber - 2.7206F) / 365.25F))

        'Optical Air Mass 
        Dim Sg As Single = 0.5 'représente la concentration des aérosols
        Dim wg As Single = 2.165F * singlePower(1.098F + Temperature / 100, 8.02F)
        'Traduit la capacité de l'eau pour absorber la lumière
        Dim ug As Single = wg * Sg
        'proportion d'eau présente sous forme de vapeur
        Dim K As Single
        'Le principe de la loi de Beer veut que, qu ' une certaine intensité lumineuse passe à travers un corps transparent, l'absorption soit proportionnelle à l'intensité lumineuse incidente et à la concentration du constituant, d'où la loi dite de Beer: I = I0.exp(-k.C.L) ou encore I = I0.exp(-K.m)
        K = 2.4F + 14.6F * Batm + 0.4F * (1 + 2 * Batm) * singleLOG(ug)

        Dim pi As Single 'la pression d'air moyenne au niveau du détecteur
        pi = singlePower(101325 * (1 - 0.0000226F * Altitude), 5.26F)

        Dim nes As Single
        '101325 est nécessaire à ce calcul s'agissant de la proportion de m
        nes = pi / (101325 * singleSIN(Sunheight) + 15198.75F * singlePower(3.885F + Sunheight * 180 / singlePI, -1.253F))
        Dim ne0 As Single
        ne0 = 1 / (0.9F * nes + 9.4F)
        ' ne0 est la masse d'air à une entité de mesure (lecture du détecteur) lorsque l'on considère que la pression d'air et les réactions négligeables
        'Décroissance exponentielle (loi de Beer) vis à vis de nes
        Return Esol_amp * singleEXP(-K / (0.9F + 9.4F * singleSIN(Sunheight)))

    End Function

    ''' <summary>
    ''' INPUT : les caractéristiques de la date
    ''' OUTPUT : le jour julien qui permet de gérer les périodes complexes
    ''' </summary>
    ''' <remarks>Created in 2012 CreaedDate January 20, 2016</remarks>
    Public Function Calcul_Jour_Julien(CurrentDate As Date, Jour As Single, Mois As Single, Annee As Single, Heure As Single, Minute As Single, Seconde As Single) As Single
        'Calcule éghémiride du jajour julien
        Dim L_nouveau As Single, L_ancien As Single
        Dim Heure_decimale As Single
        Heure_decimale = Jour + Heure / 24 + Minute / 1440 + Seconde / 86400

        'Décomposition de l'egemeride en deux parties..., le malas et le l'ajouté
        L_ancien = Annee
        L_nouveau = Mois
        If (L_nouveau = 1 Or L_nouveau = 2) Then
            L_ancien = L_ancien - 1
            L_nouveau = L_nouveau + 12
        End If

        Dim A As Single, B As Single
        A = Int(L_ancien / 100)
        B = 2 - A + Int(A / 4)

        Dim MM As Single
        MM = Int(365.25F * (L_ancien + 4716)) + Int(30.6001F * (L_nouveau + 1)) + Heure_decimale + B - 1524.5F

        'Ajustement à l'heure de Greenwitch
        Dim utc_time As Single, local_time As Single, jj_utc As Single, jj_local As Single
        If (CurrentDate.Subtract(CurrentDate.ToUniversalTime).TotalHours <= 1) Then
            local_time = 1
        Else
            local_time = 2
        End If
        utc_time = MM - local_time / 24
        jj_local = MM - local_time / 24 - 2451545
        Return jj_local
    End Function


    ''' <summary>
    ''' INPUT : les caractéristiques du jour julien
    ''' OUTPUT : l'ascentions droites du soleil à la date de référence
    ''' </summary>
    ''' <remarks>Created in 2012 CreaedDate January 20, 2016</remarks>
    Public Function Ascension_droite(Jour_nouveau As Single) As Single
        'Excentricité :
        Dim ISOLEILaves As Single
        Dim Anomalie As Single, Longitude_moyenne_vraie As Single, Longitude_vraie_soleil As Single, Obliquite_ecliptique As Single

        Anomalie = 357.529F + 0.9856003F * Jour_nouveau 'anomalie moyenne

        Longitude_moyenne_vraie = 280.459F + 0.9856474F * Jour_nouveau

        Longitude_vraie_soleil = Longitude_moyenne_vraie + 1.915F * singleSIN(Anomalie * singlePI / 180) + 0.02F * singleSIN(2 * Anomalie * singlePI / 180)

        Obliquite_ecliptique = 23.439F - 0.00000036F * Jour_nouveau

        ISOLEILaves = (singleATAN(singleCOS(Obliquite_ecliptique * singlePI / 180) * singleSIN(Longitude_vraie_soleil * singlePI / 180) / singleCOS(Longitude_vraie_soleil * singlePI / 180)) * (180 / singlePI) / 15)

        If (singleCOS(Longitude_vraie_soleil * singlePI / 180) < 0) Then
            ISOLEILaves = 12 + ISOLEILaves
        End If

        If (singleCOS(Longitude_vraie_soleil * singlePI / 180) > 0 And singleSIN(Longitude_vraie_soleil * singlePI / 180) < 0) Then
            ISOLEILaves = ISOLEILaves + 24
        End If
        Return ISOLEILaves
    End Function

    ''' <summary>
    ''' INPUT : Le jour julien d'une date donnée.
    '''         Les données d'entrée ne tiennent pas compte du changement d'heure d'été - hiver
    ''' OUTPUT : la déclinaison du soleil à la date de référence
    ''' </summary>
    ''' <remarks>Created in 2012 CreaedDate January 20, 2016</remarks>
    Public Function Declinaison(Jour_nouveau As Single) As Single
        'Déclinaison
        Dim DSOLAvant As Single
        'Excentricité :
        Dim Anomalie As Single, Longitude_moyenne_vraie As Single, Longitude_vraie_soleil As Single, Obliquite_ecliptique As Single

        Anomalie = 357.529F + 0.9856003F * Jour_nouveau 'anomalie moyenne

        Longitude_moyenne_vraie = 280.459F + 0.9856474F * Jour_nouveau

        Longitude_vraie_soleil = Longitude_moyenne_vraie + 1.915F * singleSIN(Anomalie * singlePI / 180) + 0.02F * singleSIN(2 * Anomalie * singlePI / 180)

        Obliquite_ecliptique = 23.439F - 0.00000036F * Jour_nouveau

        DSOLAvant = singleASIN(singleSIN(Obliquite_ecliptique * singlePI / 180) * singleSIN(Longitude_vraie_soleil * singlePI / 180))
        Return DSOLAvant
    End Function

    ''' <summary>
    ''' Angle horaire Tsv Temps Solaire Vrai
    ''' </summary>
    ''' <param name="Jour_nouveau">Jour julien calculé par la formule : Jour_nouveau par Calcul_Jour_Julien</param>
    ''' <param name="ascension_droite">Valeur de sortie de la fonction Ascension_droite</param>
    ''' <param name="longitude">Longitude de la station en radian</param>
    ''' <returns>Retourne l'angle horaire à la date de référence</returns>
    Public Function HourAngle(CurrentDate As Date, Jour_nouveau As Single, ascension_droite As Single, longitude As Single, Jour2 As Single, Mois2 As Single, Annee2 As Single, Heure2 As Single, Minute2 As Single, Seconde2 As Single) As Single
        'Temps sidéral Ty = Y / 36525, il exprime en siècles le temps qui s'est écoulé depuis l'instant zéro choisi (31 Décembre 1899, midi)
        Dim mTy As Single
        'Le temps sidéral est alors donné par A0 (heure, minute et seconde) en degré décimaux (A0 ramené entre 0 et 24 heures).
        Dim mA0 As Single, A02 As Single, A0dec As Single, A0_angular As Single
        mTy = Jour_nouveau / 36525
        mA0 = 24110.549F + 8640185 * mTy + 0.093104F * (mTy * mTy) - 0.0000062F * (mTy * mTy * mTy) 'mA0 = Théta0 degrés
        A02 = mA0 / 3600
        A0dec = A02 / 24
        A0dec = (A0dec - Int(A0dec)) * 24
        A0_angular = 360 * A0dec / 23.9344F 'le facteur 23.934 représente le nombre d'heure sidérale par jour (analogue de 24)
        Dim AngleHoraire As Single
        Dim utc_time As Single, local_time As Single
        'Calcul de l'heure locale (UTC)
        If (CurrentDate.Subtract(CurrentDate.ToUniversalTime).TotalHours <= 1) Then
            utc_time = 1
        Else
            utc_time = 2
        End If

        Dim HL As Single = (Heure2 - utc_time - 12 + Minute2 / 60 + Seconde2 / 3600) * 360 / 23.9344F
        Dim HL2 As Single = HL + A0_angular
        AngleHoraire = HL2 - ascension_droite * 15 + longitude
        AngleHoraire = AngleHoraire * singlePI / 180
        Return AngleHoraire
    End Function

    ''' <summary>
    ''' Retourne l'angle horaire simplifié
    ''' </summary>
    ''' <returns>valeur en radian</returns>
    Public Function HourAngle_Simplified(HourNumber As Single, CurrentDate As Date) As Single
        If (CurrentDate.Subtract(CurrentDate.ToUniversalTime).TotalHours <= 1) Then
            Return 180 * ((HourNumber - 1) / 12 - 1) * 2 * singlePI / 360
        Else
            Return 360 * ((HourNumber - 2 - 12) / 24) * 2 * singlePI / 360
        End If
    End Function


    ''' <summary>
    ''' Déclinaison solaire simplifiée.
    ''' Supposer que la terre suit une trajectoire circulaire
    ''' </summary>
    ''' <param name="DayNumber">Le jour julien à partir du premier janvier</param>
    ''' <returns>Retourne la déclinaison solaire. En radian</returns>
    Public Function Declinaison_Simplified(DayNumber As Integer) As Single
        Dim B As Single = (0.985F * DayNumber - 80) * 2 * singlePI / 360
        Dim C As Single = 0.398F * singleSIN(B)
        Return singleASIN(C)
    End Function


    ''' <summary>
    ''' Retoune l'ecart angulaire entre le soleil et la station. 
    ''' Position du soleil par rapport à la surface terrestre
    ''' </summary>
    ''' <param name="Lat">Latitude de la station en radian</param>
    ''' <param name="Dec">Déclinaison solaire à la date considérée</param>
    ''' <param name="HourAngle">Angle horaire solaire à la date considérée</param>
    ''' <returns>Hauteur solaire en radian</returns>
    Public Function SunHeight_Simplified(Lat As Single, Dec As Single, HourAngle As Single) As Single
        ' Latitude de la station considérée entre -pi/2 et pi/2
        Dim A As Single = singleSIN(Lat) * singleSIN(Dec) + singleCOS(Lat) * singleCOS(Dec) * singleCOS(HourAngle)
        Return singleASIN(A)
    End Function

    ''' <summary>
    ''' Calcul de l'azimuth pour le calcul simplifié. Exprimé en radian
    ''' </summary>
    ''' <param name="Dec">Déclinaison solaire à la date considérée</param>
    ''' <param name="HourAngle">Angle horaire solaire à la date considérée</param>
    ''' <param name="SunHeight">Hauteur solaire en radian</param>
    ''' <returns>Position du soleil sur une ligne de latitude</returns>
    Public Function Azimuth_Simplified(Dec As Single, HourAngle As Single, SunHeight As Single) As Single
        Dim B As Single = singleCOS(Dec) * singleSIN(HourAngle) / singleCOS(SunHeight)
        Return singleASIN(B)
    End Function

    Public Function SunHeight(Lat As Single, Dec As Single, HourAngle As Single) As Single
        Return singleASIN(singleSIN(Dec) * singleSIN(Lat) - singleCOS(Dec) * singleCOS(Lat) * singleCOS(HourAngle))
    End Function

    Public Function Azimuth(Dec As Single, HourAngle As Single, SunHeight As Single, Lat As Single) As Single
        Dim Bet As Single, az_angle As Single, Phi As Single

        'Pour chaque ligne de latitude, on a une position du soleil (azimuth) qui est déterminée à partir du calcul suivant : 
        Phi = Lat
        Bet = singleACOS((singleSIN(Dec) - singleSIN(Phi) * singleSIN(SunHeight)) / (singleCOS(Phi) * singleCOS(SunHeight))) * 180 / singlePI
        Dim A As Single
        A = singleCOS(Dec) * singleSIN(HourAngle) / singleCOS(SunHeight)
        ' Valeur strictement décroissante en degré en fonction de l'heure de la journée
        ' -azv = 180 degré (décrivant le comportement du soleil par rapport à l'horizontal
        ' -azv = 360 - Bet
        ' - azc' est la valeur de Azimuth calculée et azu corrigée (dans l'idée de se rapprocher le plus possible de la réalité)

        If (A < 0) Then
            az_angle = (360 - Bet) * singlePI / 180
        Else
            az_angle = Bet * singlePI / 180
        End If

        Return az_angle
    End Function


    Public Function IncidenceAngle(Inclination As Single, Exposure As Single, Azimuth As Single, SunHeight As Single) As Single
        ' Il s'agit de démonter l'angle d'incidence entre le soleil et le panel
        ' C'est utile pour le calcul du rayottement direct du panel
        ' SH : Sunheight, représente l'elevation angulaire du soleil or pour les modèles statiques cette grandeur mesure plutot l'angulation entre le soleil et l'horizontal
        ' A  = sin(I) * cos(SH) * cos(E-A) + cos(I) * sin(SH)
        Dim Icoeff As Single = singleSIN(Inclination) * singleCOS(SunHeight) * singleCOS(Exposure - Azimuth) + singleCOS(Inclination) * singleSIN(SunHeight)
        'Calculer l'angle entre le soleil et le panel
        Dim AngleIncidence As Single = singleACOS(Icoeff)
        If (SunHeight < 0) Then 'theta = 90°
            AngleIncidence = singlePI / 2
        End If
        If (AngleIncidence > singlePI / 2) Then
            AngleIncidence = singlePI / 2
        End If
        Return AngleIncidence
    End Function

    Public Function IncidenceStation(SunHeight As Single) As Single
        If (SunHeight < 0) Then
            SunHeight = 0
        End If
        Return (singlePI / 2 - SunHeight)
    End Function

    Public Sub CH2WGS(ByRef _x As Single, ByRef _y As Single)
        ' Converts old Swiss system, CH 1903 to WGS84
        ' adapted from Scilab code

        ' Convert CH y/x to WGS lat
        ' == (old-Ynew/1000000)
        Dim y_aux As Single = (_y - 200000) / 1000000
        ' (old-Xnew/1000000)
        Dim x_aux As Single = (_x - 600000) / 1000000
        ' Convert CH y/x to WGS lat
        Dim lat As Single = 2.6779094F + 4.728982F * x_aux + 0.791484F * x_aux * y_aux + 0.1306F * x_aux * singlePower(y_aux, 2) - 0.0436F * singlePower(x_aux, 3)

        ' Convert CH y/x to WGS long
        Dim lng As Single = 16.9023892F + 3.238272F * y_aux - 0.270978F * singlePower(x_aux, 2) - 0.002528F * singlePower(y_aux, 2) - 0.0447F * singlePower(x_aux, 2) * y_aux - 0.014F * singlePower(y_aux, 3)

        ' Unit 10000" to 1 " and convert seconds to degrees (dec)
        lat = lat * 100 / 36
        lng = lng * 100 / 36
        ' Longitude is in the WGS system, Y before X so I permute both
        ' result in opposite asignation to _y <- lng
        ' to _x <- lat
        _y = lng
        _x = lat
    End Sub
    Public Sub WGS2CH(ByRef _x As Single, ByRef _y As Single)

        ' Convert WGS lat/long (°dec) to CH
        Dim y_aux As Single = (_y / 0.00027777778F - 169028.66F) / 10000
        Dim x_aux As Single = (_x / 0.00027777778F - 26782.5F) / 10000
        Dim llx As Single = 600072.4F + 211455.94F * x_aux - 10938.51F * x_aux * y_aux - 0.36F * x_aux * singlePower(y_aux, 2) - 44.54F * singlePower(x_aux, 3)
        Dim lly As Single = 200147.06F + 308807.94F * y_aux + 3745.25F * singlePower(x_aux, 2) + 76.63F * singlePower(y_aux, 2) - 194.56F * singlePower(x_aux, 2) * y_aux + 119.79F * singlePower(y_aux, 3)
        _x = llx
        _y = lly
    End Sub


    ''' <summary>
    ''' Retourne la température du sol estimée pour le jour de l'année
    ''' </summary>
    Public Function Compute_T_sol(ByVal CurrentDay As Single, ByVal Tpositive_Last30days As Single, ByVal Tsol_amp As Single, ByVal Tsol_av As Single, Optional NumDayPhase As Integer = 85) As Single
        'This kind of computation allow no memory
        Dim Tsol As Single
        'avec NumDayPhase qui correspond au décalage max du modèle estimé sur le site de l'Ecole Polytechnique de Lausanne
        Tsol = ((Tsol_av + Tsol_amp * singleSIN(((CurrentDay - NumDayPhase) / 365) * 6.28F)) * 0.5F)
        Tsol = Tsol + 0.5F * Tpositive_Last30days
        Return Tsol
    End Function


    Public Class ShieldMES
        'Thetcr is calculating to allow offseting
        Public Property isSuspension As Boolean = True
        Public Property ThetaCr As Single

        Sub New()

        End Sub


        ''' <summary>
        ''' Repose on la relation de Theta critique et Re_number
        ''' </summary>
        Sub EvaluateSuspensionCriteria(ByVal Re As Single, ByVal Theta As Single)
            If Re < 0.2F Then
                If Theta < 0.6F Then
                    isSuspension = False
                End If
                ThetaCr = 0.6F
            ElseIf Re < 0.3F Then
                If Theta < 0.35F Then
                    isSuspension = False
                End If
                ThetaCr = 0.35F
            ElseIf Re < 0.4F Then
                If Theta < 0.28F Then
                    isSuspension = False
                End If
                ThetaCr = 0.28F
            ElseIf Re < 0.5F Then
                If Theta < 0.22F Then
                    isSuspension = False
                End If
                ThetaCr = 0.22F
            ElseIf Re < 0.6F Then
                If Theta < 0.18F Then
                    isSuspension = False
                End If
                ThetaCr = 0.18F
            ElseIf Re < 0.8F Then
                If Theta < 0.15F Then
                    isSuspension = False
                End If
                ThetaCr = 0.15F
            ElseIf Re < 1.0F Then
                If Theta < 0.11F Then
                    isSuspension = False
                End If
                ThetaCr = 0.11F
            ElseIf Re < 2.0F Then
                If Theta < 0.06F Then
                    isSuspension = False
                End If
                ThetaCr = 0.06F
            ElseIf Re < 3.0F Then
                If Theta < 0.045F Then
                    isSuspension = False
                End If
                ThetaCr = 0.045F
            ElseIf Re < 4.0F Then
                If Theta < 0.04F Then
                    isSuspension = False
                End If
                ThetaCr = 0.04F
            ElseIf Re < 5.0F Then
                If Theta < 0.06F Then
                    isSuspension = False
                End If
                ThetaCr = 0.06F
            ElseIf Re < 6.0F Then
                If Theta < 0.08F Then
                    isSuspension = False
                End If
                ThetaCr = 0.08F
            ElseIf Re < 7.0F Then
                If Theta < 0.1F Then
                    isSuspension = False
                End If
                ThetaCr = 0.1F
            ElseIf Re < 8.0F Then
                If Theta < 0.13F Then
                    isSuspension = False
                End If
                ThetaCr = 0.13F
            ElseIf Re < 9.0F Then
                If Theta < 0.17F Then
                    isSuspension = False
                End If
                ThetaCr = 0.17F
            ElseIf Re < 10.0F Then
                If Theta < 0.18F Then
                    isSuspension = False
                End If
                ThetaCr = 0.18F
            ElseIf Re < 15.0F Then
                If Theta < 0.25F Then
                    isSuspension = False
                End If
                ThetaCr = 0.25F
            ElseIf Re < 20.0F Then
                If Theta < 0.4F Then
                    isSuspension = False
                End If
                ThetaCr = 0.4F
            ElseIf Re < 30.0F Then
                If Theta < 0.6F Then
                    isSuspension = False
                End If
                ThetaCr = 0.6F
            ElseIf Re < 40.0F Then
                If Theta < 0.7F Then
                    isSuspension = False
                End If
                ThetaCr = 0.7F
            ElseIf Re < 100.0F Then
                If Theta < 0.8F Then
                    isSuspension = False
                End If
                ThetaCr = 0.8F
            Else
                If Theta < 0.9F Then
                    isSuspension = False
                End If
                ThetaCr = 0.9F
            End If
        End Sub

    End Class


End Module
