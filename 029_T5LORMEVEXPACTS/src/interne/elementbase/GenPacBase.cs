/*
 * Shared base for the heat-pump generators: it holds performance, Pabs and COR input matrices
 * indexed [aval temperature, amont temperature] and reads values from them either by interpolation
 * or at a pivot cell. When StatutDonnee says the performances are certified, the matrices are
 * parsed from the three text properties. Otherwise they are allocated at the sizes derived classes
 * supply, and only the pivot cell is filled from the declared values. Derived classes provide the
 * pivot position, the sizes and the other abstract members, and their Run methods set
 * _DonneesCalendrier. The adjusted rate is derived from Statut_Taux and TauxInitial on first read
 * and then cached.
 */
using System;
using System.Globalization;
using RT2012.Extensions;
using RT2012;

namespace T5_LORMEVEX_PAC_TS.interne.elementbase
{
    abstract class GenPacBase : IMoteur_Generateur_Thermodynamique
    {
        #region Enumérations

        internal enum EnumSyst_thermo_TS : int
        {
            Air_Eau = 1,
            Eau_nappe_Eau = 2,
            Eau_glycolee_Eau = 3,
        }

        internal enum EnumStatutValPivot : int
        {
            SansObjet = 0,
            ValDefaut = 2,
            ValDeclaree = 1,
        }

        internal enum EnumStatutDonnee : int
        {
            ValPerfCertif = 1,
            ValPerfNonCertif = 2,
        }

        /// <summary>
        /// Selects how initialiserTauxAjuste derives TauxAjuste; any other value cast to this type
        /// makes that read throw.
        /// </summary>
        internal enum EnumStatutTaux : int
        {
            Certifie = 0,
            Justifie = 1,
            ParDefaut = 2,
        }
        #endregion

        #region variables d'instances
        /// <summary>
        /// Cache behind TauxAjuste: filled on first read and never cleared, so changing Statut_Taux
        /// or TauxInitial afterwards has no effect.
        /// </summary>
        private double? _TauxAjuste = null;
        //Indexs sont [température aval,température amont]
        protected double[,] _TableauPabs;
        /// <summary>
        /// _TableauPerformance and _TableauCOR use the same [aval, amont] indexing; all three are
        /// built or parsed by InitialiserMatriceDepuisEntree.
        /// </summary>
        protected double[,] _TableauPerformance;
        protected double[,] _TableauCOR;

        /// <summary>
        /// Temperature axes and matrices read by _ValCopOuEerAjuste, _ValPabsAjuste and
        /// interpolerDepuisMatriceAvalAmont; the matrices are indexed [aval, amont] against these
        /// axes.
        /// </summary>
        protected double[] _TableauGenereValTempAmont;
        protected double[] _TableauGenereValTempAval;
        protected double[,] _TableauGenereMatricePerformances;
        protected double[,] _TableauGenereMatricePuissanceAbsorbeePleineCharge;

        /// <summary>
        /// Assigned by the derived Run methods just before they call the base calculation.
        /// </summary>
        protected DonneesCalendrier _DonneesCalendrier;
        #endregion

        #region Abstract
        /// <summary>
        /// Pivot cell position and matrix sizes: the non-certified path allocates matrices of these
        /// sizes, and the pivot is the one cell that is kept or filled from declared values.
        /// </summary>
        protected abstract int _indexPivotTav { get; }
        protected abstract int _indexPivotTam { get; }
        protected abstract int _tailleTableauIndiceTav { get; }
        protected abstract int _tailleTableauIndiceTam { get; }
        protected abstract double _COP_util_max { get; }
        public abstract RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get; }
        #endregion

        #region Propriétés communes entre T5 et TS
        /// <summary>
        /// Système TS ou T5
        /// </summary>
        public GenPacBase.EnumSyst_thermo_TS mSyst_thermo_TS { get; set; }

        /// <summary>
        /// Données forfaitaires par défaut
        /// </summary>
        public GenPacBase.EnumStatutTaux Statut_Taux { get; set; }

        /// <summary>
        /// Part auxiliaire communes enregistrée par le moteur appelant Thermodynamique
        /// </summary>
        public double Paux_Commune { get; set; }

        /// <summary>
        /// Valeur déclarée par l'utilisateur
        /// </summary>
        public double TauxInitial { get; set; }

        /// <summary>
        /// Taux ajusté utilisé en TS et en T5 dans le cas de l'ECS. 
        /// <para>Forfaitaire=2%, certifié=valeur fournie, justifié=certifié+10%
        /// </para>
        /// </summary>
        public double TauxAjuste
        {
            // The first call computes and caches the value; if Statut_Taux is unsupported nothing
            // is cached, so every read throws again.
            get
            {
                if (!_TauxAjuste.HasValue)
                    initialiserTauxAjuste(out _TauxAjuste);
                return _TauxAjuste.Value;
            }
        }

        /// <summary>
        /// Worked values: ParDefaut gives 0.02 whatever TauxInitial is; Justifie with TauxInitial
        /// 0.05 gives 0.055; Certifie returns TauxInitial unchanged.
        /// </summary>
        private void initialiserTauxAjuste(out double? opTauxAjuste)
        {
            switch (Statut_Taux)
            {
                case EnumStatutTaux.ParDefaut:
                    opTauxAjuste = 0.02;
                    break;
                case EnumStatutTaux.Justifie:
                    opTauxAjuste = TauxInitial * 1.1;
                    break;
                case EnumStatutTaux.Certifie:
                    opTauxAjuste = TauxInitial;
                    break;
                default:
                    throw new T5Exception("Valeur de Statut_Taux non pris en charge");
            }
        }

        /// <summary>
        /// Indique si les valeurs performances sont certifiées ou déclarées par l'utilisateur, permet de savoir si la matrice doit etre lue depuis les balises ou depuis les valeurs déclarées par l'utilisateur
        /// </summary>
        public GenPacBase.EnumStatutDonnee StatutDonnee { get; set; }
        /// <summary>
        /// Valeur de l'EER ou COP déclarée par l'utilisateur au point de fonctionnement pivot
        /// </summary>
        public double Val_EerOuCop { get; set; }
        /// <summary>
        /// Valeur de Pabs déclarée par l'utilisateur au point de fonctionnement pivot
        /// </summary>
        public double Val_Pabs { get; set; }
        protected double _ValCopOuEerAjuste
        {
            get
            {
                // Reads the pivot cell of the generated performance matrix, not of the input
                // _TableauPerformance, and throws T5Exception while that matrix is null.
                if (_TableauGenereMatricePerformances == null)
                {
                    throw new T5Exception("Matrice de performance non renseignée");
                }
                return _TableauGenereMatricePerformances[_indexPivotTav, _indexPivotTam];
            }
        }
        protected double _ValPabsAjuste
        {
            get
            {
                if (_TableauGenereMatricePuissanceAbsorbeePleineCharge == null)
                {
                    throw new T5Exception("Matrice Pabs non renseignée");
                }
                // Divides the pivot cell by 1000, so a stored 3500 reads as 3.5.
                return _TableauGenereMatricePuissanceAbsorbeePleineCharge[_indexPivotTav, _indexPivotTam] / 1000;
            }
        }
        /// <summary>
        /// Valeurs déclarées par l'utilisateur ou valeurs par défaut
        /// </summary>
        public GenPacBase.EnumStatutValPivot StatutValPivot { get; set; }
        /// <summary>
        /// Contient les données sérialisées
        /// </summary>
        internal ClasseDonnees Donnees { get { return _Donnees; } }

       
        #endregion

        #region Propriétés pilotant l'interpolation
        /// <summary>
        /// A value of 0 means the temperature choice was not given and makes verifierEntree throw;
        /// both equal to 1 makes the certified path zero every matrix cell except the pivot.
        /// </summary>
        internal int ChoixTempAval { get; set; }
        internal int ChoixTempAmont { get; set; }

        #endregion

        #region Interface public de la classe mère

        /// <summary>
        /// Non utilisé pour le moment
        /// </summary>
        public RT2012.Extensions.ICOMETH_Data_Generateur Data
        {
            // Both accessors throw T5Exception on every use.
            get
            {
                throw new T5Exception("Non implémenté");
            }
            set
            {
                throw new T5Exception("Non implémenté");
            }
        }

        public RT_Types_Energies Id_En_Gen
        {
            get { return RT_Types_Energies.EnumEnergie_4; }
        }


        /// <summary>
        /// Phi_vc n'est pas renseigné
        /// </summary>
        public double Phi_vc { get; internal set; }

        /// <summary>
        /// Pmax n'est pas renseigné
        /// </summary>
        public double Pmax { get; internal set; }

        /// <summary>
        /// Q_cons n'est pas renseigné
        /// </summary>
        public double Q_cons { get; internal set; }

        /// <summary>
        /// Q_fou n'est pas renseigné
        /// </summary>
        public double Q_fou { get; internal set; }

        /// <summary>
        /// Qprelec n'est pas renseigné
        /// </summary>
        public double Qprelec { get; internal set; }

        /// <summary>
        /// Qrest n'est pas renseigné
        /// </summary>
        public double Qrest { get; internal set; }

        /// <summary>
        /// [0;1]
        /// </summary>
        public double Taux_Charge { get; internal set; }

        public double Theta_amb { get; set; }

        public double Waux_Pro { get; internal set; }

        public double Phi_Rejet { get; internal set; }

        public IMoteur_Source_Amont Source_Amont { get; set; }

        public double Theta_amont { get; set; }

        /// <summary>
        /// Puissance du circulateur amont
        /// </summary>
        public double Waux_Am { get; set; }

        /// <summary>
        /// Expected text format for the three matrices: rows separated by ';' and values by single
        /// spaces, so "1 2;3 4" becomes a 2 by 2 matrix.
        /// </summary>
        public string MatriceTexteEntreePerformance { get; set; }

        public string MatriceTexteEntreePabs { get; set; }

        public string MatriceTexteEntreeCor { get; set; }
        #endregion

        /// <summary>
        /// The column count comes from the first row, so a shorter later row leaves its trailing
        /// cells at 0 and a longer one throws IndexOutOfRangeException. Consecutive spaces create
        /// empty tokens that parse as 0 and take a column. Null or empty text returns null.
        /// </summary>
        private T[,] lireMatriceTexte<T>(string ipMatriceTexte)
        {
            if (!string.IsNullOrEmpty(ipMatriceTexte))
            {
                var lLignes = ipMatriceTexte.Split(';');
                int lNbColonne = lLignes[0].Trim().Split(' ').Length;
                var lMatrice = new T[lLignes.Length, lNbColonne];
                for (int lIndexLigne = 0; lIndexLigne < lLignes.Length; lIndexLigne++)
                {
                    var lValeurParLigne = lLignes[lIndexLigne].Trim().Split(' ');
                    for (int lIndexColonne = 0; lIndexColonne < lValeurParLigne.Length; lIndexColonne++)
                    {
                        lMatrice[lIndexLigne, lIndexColonne] = convertirChaine<T>(lValeurParLigne[lIndexColonne]);
                    }
                }
                return lMatrice;
            }
            return null;
        }
        /// <summary>
        /// A double is tried with the invariant culture, then with '.' replaced by ',', then with ','
        /// replaced by '.'; unparsable text becomes 0 rather than an error. Types other than double
        /// and int give default(T).
        /// </summary>
        private T convertirChaine<T>(string ipChaine)
        {
            Type type = typeof(T);

            if (type == typeof(double))
            {
                double ldouble;
                // Example: "1,5" fails the first two tries and parses as 1.5 on the third.
                if (!double.TryParse(ipChaine, NumberStyles.Float, CultureInfo.InvariantCulture, out ldouble))
                {
                    if (!double.TryParse(ipChaine.Replace('.', ','), NumberStyles.Float, CultureInfo.InvariantCulture, out ldouble))
                    {
                        if (!double.TryParse(ipChaine.Replace(',', '.'), NumberStyles.Float, CultureInfo.InvariantCulture, out ldouble))
                        {
                            ldouble = 0;
                        }
                    }
                }
                return (T)(Object)ldouble;
            }
            if (type == typeof(Int32))
            {
                int lint;
                // Integers are parsed with the current culture and have no fallback attempts.
                if (!int.TryParse(ipChaine, out lint))
                {
                    lint = 0;
                }
                return (T)(Object)lint;
            }
            return default(T);
        }

        /// <summary>
        /// Builds the three input matrices according to StatutDonnee; Val_Pabs, Val_EerOuCop and
        /// the abstract sizes and pivot indices must be set beforehand.
        /// </summary>
        protected void InitialiserMatriceDepuisEntree()
        {
            // Non-certified: new zero matrices replace any existing ones on every call. Only the
            // pivot cell of Pabs and performance is filled from the declared values, and COR stays
            // all zero.
            if (StatutDonnee == EnumStatutDonnee.ValPerfNonCertif)
            {
                _TableauPabs = new double[_tailleTableauIndiceTav, _tailleTableauIndiceTam];
                _TableauPabs[_indexPivotTav, _indexPivotTam] = Val_Pabs;

                _TableauPerformance = new double[_tailleTableauIndiceTav, _tailleTableauIndiceTam];
                _TableauPerformance[_indexPivotTav, _indexPivotTam] = Val_EerOuCop;

                _TableauCOR = new double[_tailleTableauIndiceTav, _tailleTableauIndiceTam];
            }
            else
            {
                // Certified: each matrix is parsed from its text only while it is still null, so
                // matrices already present are kept across calls.
                if (_TableauPabs == null)
                {
                    _TableauPabs = this.lireMatriceTexte<double>(MatriceTexteEntreePabs);
                    //Par défaut, si on n'a pas de variation climatique, on met 0 partout
                    if (ChoixTempAmont == 1 && ChoixTempAval == 1)
                    {
                        mettreMatriceAZeroSaufPivot(ref _TableauPabs);
                    }
                }
                if (_TableauPerformance == null)
                {
                    _TableauPerformance = this.lireMatriceTexte<double>(MatriceTexteEntreePerformance);
                    //Par défaut, si on n'a pas de variation climatique, on met 0 partout
                    if (ChoixTempAmont == 1 && ChoixTempAval == 1)
                    {
                        mettreMatriceAZeroSaufPivot(ref _TableauPerformance);
                    }
                }
                if (_TableauCOR == null)
                {
                    _TableauCOR = this.lireMatriceTexte<double>(MatriceTexteEntreeCor);
                    //Par défaut, si on n'a pas de variation climatique, on met 0 partout
                    if (ChoixTempAmont == 1 && ChoixTempAval == 1)
                    {
                        mettreMatriceAZeroSaufPivot(ref _TableauCOR);
                    }
                }
            }
        }

        /// <summary>
        /// Works on the matrix's own dimensions, so a pivot outside them simply means every cell
        /// becomes 0.
        /// </summary>
        private void mettreMatriceAZeroSaufPivot(ref double[,] iopMatrice)
        {
            for (int lIndexTaval = 0; lIndexTaval < iopMatrice.GetLength(0); lIndexTaval++)
            {
                for (int lIndexTamb = 0; lIndexTamb < iopMatrice.GetLength(1); lIndexTamb++)
                {
                    // Only the single cell where both indices equal the pivot survives; cells that
                    // share just a row or a column with it are zeroed.
                    if (lIndexTaval != _indexPivotTav || lIndexTamb != _indexPivotTam)
                    {
                        iopMatrice[lIndexTaval, lIndexTamb] = 0;
                    }
                }
            }
        }

        /// <summary>
        /// Bilinear blend of four cells read from the axes _TableauGenereValTempAval and
        /// _TableauGenereValTempAmont. Rows come from the aval point's I1 and I2, and columns from
        /// the amont point's. With ca and cv the C values of the amont and aval points, the weights
        /// are (1-ca)(1-cv), ca(1-cv), cv(1-ca) and ca·cv, which sum to 1. With both C values at
        /// 0.5, each cell weighs 0.25.
        /// </summary>
        protected double interpolerDepuisMatriceAvalAmont(double[,] ipMatriceAvalAmont, double ipTheta_Amont, double ipTheta_Aval)
        {
            var ltheta_amont_interpolation = new PointInterpolationTheta(_TableauGenereValTempAmont, ipTheta_Amont);
            var ltheta_aval_interpolation = new PointInterpolationTheta(_TableauGenereValTempAval, ipTheta_Aval);

            return (1 - ltheta_amont_interpolation.C) * (1 - ltheta_aval_interpolation.C) * ipMatriceAvalAmont[ltheta_aval_interpolation.I1, ltheta_amont_interpolation.I1]
                        + ltheta_amont_interpolation.C * (1 - ltheta_aval_interpolation.C) * ipMatriceAvalAmont[ltheta_aval_interpolation.I1, ltheta_amont_interpolation.I2]
                        + ltheta_aval_interpolation.C * (1 - ltheta_amont_interpolation.C) * ipMatriceAvalAmont[ltheta_aval_interpolation.I2, ltheta_amont_interpolation.I1]
                        + ltheta_amont_interpolation.C * ltheta_aval_interpolation.C * ipMatriceAvalAmont[ltheta_aval_interpolation.I2, ltheta_amont_interpolation.I2];
        }

        /// <summary>
        /// Only the certified path can leave a matrix null, when its text is null or empty; the
        /// non-certified path always creates all three.
        /// </summary>
        protected void verifierEntree()
        {
            if (_TableauCOR == null
                    || _TableauPerformance == null
                    || _TableauPabs == null)
                throw new T5Exception(string.Format("Au moins une matrice d'entrée n'est pas spécifiée"));
            if (ChoixTempAmont == 0 || ChoixTempAval == 0)
                throw new T5Exception(string.Format("Au moins une balise Theta_Aval_ ou Theta_Amont_ n'est pas spécifiée"));
        }

        #region SousClasse
        /// <summary>
        /// Per-generator data held by the base class, with Id_Fl_Aval fixed at EnumIdFluide_1.
        /// </summary>
        internal class ClasseDonnees : IData_Source_Ballon_Base_Extension
        {
            #region Propriétés
            public RT_Id_Fl_Amont Id_Fl_Amont { get; set; }
            public int Rdim { get; set; }
            public E_Id_Fluide Id_Fl_Aval
            {
                get { return E_Id_Fluide.EnumIdFluide_1; }
                // The setter accepts only the fixed value, where assigning it changes nothing; any
                // other value throws T5Exception naming the instance.
                set { if (value != Id_Fl_Aval) throw new T5Exception(string.Format("Id_Fl_Aval non valide dans {0}, voulu={1}", this.Name, this.Id_Fl_Aval)); }
            }
            public RT_Types_Fonctionnements_Generateur Id_Fou_Gen { get; set; }
            public int Index { get; set; }

            public string Name { get; set; }
            #endregion
        }
        #endregion

        /// <summary>
        /// Created with each generator and never reassigned, so Donnees always returns the same
        /// instance.
        /// </summary>
        private ClasseDonnees _Donnees = new ClasseDonnees();

    }
}
