/*
 * Holds the lookup rows and the per-fan result view model for a fan selection screen.
 * FanResultViewModel keeps the shared fan inputs plus full catalogs of motor and VFD horsepower
 * options. Its selections cascade: choosing a nominal RPM refills the motor HP list and picks its
 * first entry, and that choice refills the VFD HP list and picks its first entry. Every selection
 * setter ends by recomputing the fan energy index through the calculator that matches MotorWiring,
 * truncating it to two decimals and refreshing the flag that compares it with the minimum.
 * FanSoundResultViewModel carries sound values per octave band.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Altaria.MIS.Tools.FanSelection.Core;
using Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared;
using Altaria.MIS.Tools.SelectionTools.FEI.Contracts;
using Altaria.MIS.Tools.SelectionTools.FEI.Core;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.ViewModels
{
    #region VIEW_MODELS

    public class FanType
    {
        public int Id { get; set; }
        public string Value { get; set; }
        public bool IsDefault { get; set; }
    }

    public class FanModel
    {
        public int Id { get; set; }
        public string Value { get; set; }
        public string WheelType { get; set; }
        public bool IsDefault { get; set; }
    }

    public class MotorWiring
    {
        public MotorWiringCode Id { get; set; }
        public string Value { get; set; }
        public bool IsDefault { get; set; }
    }

    /// <summary>
    /// Nominal motor speed option. A negative Value makes ReloadMotorHPs offer only the default
    /// motor HPs, and a Value of zero or less makes both motor-based FEI calculations return null.
    /// The IsDefault entry is selected at construction and by DisableMotor.
    /// </summary>
    public class MotorRpm
    {
        public int Id { get; set; }
        public string Description { get; set; }
        public int Value { get; set; }
        public bool IsDefault { get; set; }
    }

    /// <summary>
    /// Motor horsepower option. Value is compared with the required horsepower when
    /// MotorHpCollection is filled, and IsDefault entries form the list offered when the nominal
    /// RPM is negative.
    /// </summary>
    public class MotorHp
    {
        public int Id { get; set; }
        public string Description { get; set; }
        public double Value { get; set; }
        public bool IsDefault { get; set; }
    }

    /// <summary>
    /// VFD horsepower option. Value must reach the horsepower each drive carries for the entry to
    /// be listed, and the IsDefault entry is preselected at construction.
    /// </summary>
    public class VfdHp
    {
        public int Id { get; set; }
        public string Description { get; set; }
        public double Value { get; set; }
        public bool IsDefault { get; set; }
    }

    public class FanSpeed
    {
        public int Id { get; set; }
        public string Value { get; set; }
        public bool IsDefault { get; set; }
    }

    public class WheelMaterial
    {
        public int Id { get; set; }
        public string Value { get; set; }
    }

    public class YesNo
    {
        public int Id { get; set; }
        public string Value { get; set; }
        public bool BooleanValue { get; set; }
        public bool IsDefault { get; set; }
    }

    public class DutyType
    {
        public int Id { get; set; }
        public string Value { get; set; }
        public bool IsDefault { get; set; }
    }

    /// <summary>
    /// Inputs shared by the results of one selection. Quantity is both the motor count passed to
    /// the calculators and the number whose divisors become the VFD count choices.
    /// </summary>
    public class FanUIInput
    {
        public double Cfm { get; set; }
        public double TotalStaticPressure { get; set; }
        public double OperatingTemp { get; set; }
        public double Altitude { get; set; }
        public int Quantity { get; set; }
    }

    public class AdditionalFeiInput
    {
        public MotorWiringCode MotorWiring { get; set; }
        public int? VfdQuantity { get; set; }
    }

    public class FanResultViewModel : BindableBase
    {
        /// <summary>
        /// Held by reference and read at each recalculation, so the input values current at that
        /// moment are used.
        /// </summary>
        private readonly FanUIInput _inputs;
        //All mapper results
        private int _size;
        private double _rpm;
        private double? _bareFanEnergyIndex;
        private double? _fanEnergyIndex;
        private double _maxRpm;
        private double _brakeHp;
        private double _driveHp;
        private double _staticEfficiency;
        private double _class;
        private double _percentageWidth;
        private double _minimumFanEnergyIndex;

        /// <summary>
        /// Full motor HP catalog, filtered into MotorHpCollection on each reload, so clearing the
        /// bound list never loses options.
        /// </summary>
        private readonly MotorHp[] _allMotorHps;
        /// <summary>
        /// Full VFD HP catalog, filtered into VfdHpCollection on each reload in the same way.
        /// </summary>
        private readonly VfdHp[] _allowedVfdHps;


        public FanResultViewModel(FanUIInput inputs, MotorRpm[] nominalRPMs, MotorHp[] allowedMotorHps, VfdHp[] allowedVfdHps)
        {
            _inputs = inputs;
            _allMotorHps = allowedMotorHps;
            _allowedVfdHps = allowedVfdHps;
            InletSound = new FanSoundResultViewModel();
            OutletSound = new FanSoundResultViewModel();
            NominalRpmCollection = new ObservableCollection<MotorRpm>(nominalRPMs);
            MotorHpCollection = new ObservableCollection<MotorHp>();
            VfdQuantityCollection = new ObservableCollection<int>();
            VfdHpCollection = new ObservableCollection<VfdHp>(allowedVfdHps);
            // If a default RPM exists, this cascades: the motor HP list is rebuilt from the
            // current Rpm and BrakeHp. If that selects a motor HP, VfdHpCollection is cleared,
            // because no VFD count is chosen yet, before the next line picks a default VFD HP from
            // whatever remains.
            SelectedMotorNominalRpm = NominalRpmCollection.FirstOrDefault(x => x.IsDefault);
            SelectedVfdHp = VfdHpCollection.FirstOrDefault(x => x.IsDefault);
        }

        public FanSoundResultViewModel InletSound { get; private set; }
        public FanSoundResultViewModel OutletSound { get; private set; }
        public bool IsSelected { get => _isSelected; set => SetProperty(ref _isSelected, value); }

        #region MOTOR WIRING TO FEI
        public int CfmPerFan { get => _cfmPerFan; set => SetProperty(ref _cfmPerFan, value); }
        /// <summary>
        /// As in the other selection setters, UpdateFei runs even when the value is unchanged, so
        /// reassigning the same code forces a recalculation.
        /// </summary>
        public MotorWiringCode MotorWiring { get => _motorWiring; set { SetProperty(ref _motorWiring, value); UpdateFei(); } }
        #endregion

        #region MOTOR ANALYSIS DATA

        public int Size { get => _size; set => SetProperty(ref _size, value); }
        public double Rpm { get => _rpm; set => SetProperty(ref _rpm, value); }
        public double? BareFanEnergyIndex { get => _bareFanEnergyIndex; set => SetProperty(ref _bareFanEnergyIndex, value); }
        public double? FanEnergyIndex { get => _fanEnergyIndex; set => SetProperty(ref _fanEnergyIndex, value); }
        public double MaxRpm { get => _maxRpm; set => SetProperty(ref _maxRpm, value); }
        public double BrakeHp { get => _brakeHp; set => SetProperty(ref _brakeHp, value); }
        public double DriveHp { get => _driveHp; set => SetProperty(ref _driveHp, value); }
        public double StaticEfficiency { get => _staticEfficiency; set => SetProperty(ref _staticEfficiency, value); }
        public double Class { get => _class; set => SetProperty(ref _class, value); }
        public double PercentageWidth { get => _percentageWidth; set => SetProperty(ref _percentageWidth, value); }
        public double MinimumFanEnergyIndex
        {
            get => _minimumFanEnergyIndex;
            set 
            {
                // The comparison flag depends on this value, so it is announced as well, even when
                // SetProperty finds no change.
                SetProperty(ref _minimumFanEnergyIndex, value);
                RaisePropertyChanged(nameof(IsFanEnergyGreaterThanMinimum));
            }
        }
        /// <summary>
        /// True when no FEI could be computed, so a missing value never marks the fan as below the
        /// minimum. Otherwise it compares against the minimum: 1.05 against 1.00 gives true.
        /// </summary>
        public bool IsFanEnergyGreaterThanMinimum => !FanEnergyIndex.HasValue || FanEnergyIndex >= MinimumFanEnergyIndex;

        public ObservableCollection<MotorRpm> NominalRpmCollection { get; }
        public ObservableCollection<MotorHp> MotorHpCollection { get; }
        public ObservableCollection<int> VfdQuantityCollection { get; }
        public ObservableCollection<VfdHp> VfdHpCollection { get; }

        #endregion

        private MotorRpm _selectedMotorNominalRpm;
        private MotorHp _selectedMotorHp;
        private int? _selectedVfdQuantity = default;
        private VfdHp _selectedVfdHp;
        private MotorWiringCode _motorWiring;
        private int _cfmPerFan;
        private bool _isSelected;

        public FanCurve CurveA { get; set; }
        public FanCurve CurveB { get; set; }
        public FanCurve CurveC { get; set; }

        public MotorRpm SelectedMotorNominalRpm
        {
            get => _selectedMotorNominalRpm;
            set 
            {
                // The motor HP list is rebuilt only when the RPM actually changes, while the FEI
                // is recomputed on every assignment.
                if (SetProperty(ref _selectedMotorNominalRpm, value))
                {
                    ReloadMotorHPs();
                }
                UpdateFei();
            }
        }

        /// <summary>
        /// Rebuilds the motor HP choices and selects the first, which cascades into the VFD list.
        /// When Rpm is below the nominal speed, brake horsepower is scaled up by their ratio: Rpm
        /// 900, nominal 1800 and BrakeHp 2 give a multiplier of 0.5 and a minimum of 4.00 HP. At or
        /// above the nominal speed, the multiplier stays 1.
        /// </summary>
        private void ReloadMotorHPs()
        {
            MotorHpCollection.Clear();

            if (SelectedMotorNominalRpm == null)
                return;

            // A negative nominal RPM skips the speed-based sizing and offers only the catalog's
            // default HPs.
            if (SelectedMotorNominalRpm.Value < 0)
            {
                var defaultHps = _allMotorHps.Where(x => x.IsDefault).ToArray();
                MotorHpCollection.AddRange(defaultHps);
                SelectedMotorHp = MotorHpCollection.FirstOrDefault();
                return;
            }

            var maxRpm = SelectedMotorNominalRpm.Value;
            double multiplier = 1.0;
            if (Rpm < maxRpm)
            {
                multiplier = Rpm / maxRpm;
            }
            var minHp = Math.Round(BrakeHp / multiplier, 2);
            var mhp = _allMotorHps
                .Where(x => x.Value >= minHp)
                .ToArray();
            MotorHpCollection.AddRange(mhp);
            SelectedMotorHp = MotorHpCollection.FirstOrDefault();
        }

        /// <summary>
        /// Returns to the default RPM. If that RPM is already selected, the HP lists are kept and
        /// only the FEI is recomputed.
        /// </summary>
        public void DisableMotor()
        {
            SelectedMotorNominalRpm = NominalRpmCollection.FirstOrDefault(x => x.IsDefault);
        }

        public MotorHp SelectedMotorHp
        {
            get => _selectedMotorHp;
            set
            {
                // A changed motor HP resizes the VFD choices, since the minimum VFD HP is derived
                // from it.
                if (SetProperty(ref _selectedMotorHp, value))
                {
                    ReloadVfdHPs();
                }
                UpdateFei();
            }
        }

        public int? SelectedVfdQuantity
        {
            get => _selectedVfdQuantity;
            set
            {
                // A changed VFD count alters the horsepower each drive must carry, so the VFD HP
                // list is rebuilt.
                if (SetProperty(ref _selectedVfdQuantity, value))
                {
                    ReloadVfdHPs();
                }
                UpdateFei();
            }
        }

        public VfdHp SelectedVfdHp { get => _selectedVfdHp; set { SetProperty(ref _selectedVfdHp, value); UpdateFei(); } }

        /// <summary>
        /// Rebuilds the VFD HP choices for the chosen motor HP and VFD count, then selects the
        /// first. The list stays empty when no motor HP or count is chosen, or when the motor HP is
        /// not positive; SelectedVfdHp is then left as it was.
        /// </summary>
        private void ReloadVfdHPs()
        {
            VfdHpCollection.Clear();

            if (SelectedMotorHp == null || !SelectedVfdQuantity.HasValue)
                return;

            // Validate the hp to prevent inf results on calcs
            if (SelectedMotorHp.Value <= 0)
                return;

            // Each drive must cover the motors it serves: a 5 HP motor, 6 fans and 3 drives give a
            // minimum of 10 HP per drive.
            var minHp = SelectedMotorHp.Value * _inputs.Quantity / SelectedVfdQuantity.Value;
            var vhps = _allowedVfdHps
                .Where(x => x.Value >= minHp)
                .ToArray();
            VfdHpCollection.AddRange(vhps);
            SelectedVfdHp = VfdHpCollection.FirstOrDefault();
        }

        /// <summary>
        /// Fills the VFD count choices with the divisors of the fan quantity, so each drive serves
        /// the same number of fans, and selects the first. For example, 6 fans give 1, 2, 3 and 6,
        /// and the first is 1 whenever the quantity is at least 1.
        /// </summary>
        private void ReloadVfdQuantities()
        {
            VfdQuantityCollection.Clear();
            var fanQuantity = _inputs.Quantity;
            var divisors = new List<int>();
            // Test every integer up to the fan quantity to see if it divides it
            for (int k = 1; k <= fanQuantity; k++)
            {
                if (fanQuantity % k != 0) continue;

                // If multiple is perfectly divisible, then rounded answer will be the same as unrounded
                var unroundedAnswer = (double)fanQuantity / k;
                // AwayFromZero is used to compensate for floating point representation, which might
                // cause 15.0000000008652 to round the wrong way towards a number
                var roundedAnswer = Math.Round(unroundedAnswer, 0, MidpointRounding.AwayFromZero);

                // Found a divisor
                divisors.Add((int)roundedAnswer);
            }
            // Quotients are collected largest first (6, 3, 2, 1 for 6 fans), so they are sorted
            // ascending before the first is chosen.
            VfdQuantityCollection.AddRange(divisors.OrderBy(x => x));
            SelectedVfdQuantity = VfdQuantityCollection.FirstOrDefault();
        }

        /// <summary>
        /// The explicit HP reload is needed because setting the VFD count triggers one only when
        /// the count changes.
        /// </summary>
        public void EnableVfd()
        {
            ReloadVfdQuantities();
            ReloadVfdHPs();
        }

        public void DisableVfd()
        {
            // Clearing the count empties the VFD HP list. The explicit reload below also empties
            // it when no count was set before, so the list ends empty either way.
            SelectedVfdQuantity = default;
            ReloadVfdHPs();
        }

        /// <summary>
        /// Returns null unless motor HP, nominal RPM, VFD count and VFD HP are all chosen and
        /// positive. Otherwise it sends per-fan airflow, pressure, brake HP, site conditions, motor
        /// data and drive data to the calculator.
        /// </summary>
        private double? CalculateVfdFei()
        {
            if (SelectedMotorHp == null || 
                SelectedMotorNominalRpm == null || 
                SelectedVfdQuantity == null || 
                SelectedVfdHp == null)
                return default;

            if (SelectedMotorNominalRpm?.Value <= 0 || SelectedMotorHp?.Value <= 0 || SelectedVfdQuantity <= 0 || SelectedVfdHp?.Value <= 0)
                return default;

            // Build the model data needed for the FE calc tool
            var feiInputs = new FanEnergyIndexWithVfdInputs
            {
                Cfm = CfmPerFan,
                TotalStaticPressure = _inputs.TotalStaticPressure,
                BHP = BrakeHp,
                Altitude = _inputs.Altitude,
                OperatingTemperature = _inputs.OperatingTemp,

                // Specific Motor HP
                MotorPower = SelectedMotorHp?.Value ?? 0,
                NominalRpm = (SelectedMotorNominalRpm?.Value ?? 0),
                QuantityMotors = (_inputs.Quantity),

                // Specific VFD selection
                VfdPower = SelectedVfdHp?.Value ?? 0,
                VfdQuantity = (SelectedVfdQuantity ?? 0)
            };

            var tool = new FanEnergyIndexCalculator<FanEnergyIndexWithVfdOutput>(feiInputs);
            var feiResults = tool.Calculate();

            return feiResults.FanElectricalIndex;
        }

        /// <summary>
        /// Works like the VFD case but without drive data, and needs only a positive motor HP and
        /// nominal RPM.
        /// </summary>
        private double? CalculateReferenceMotorFei()
        {
            if (SelectedMotorHp == null || SelectedMotorNominalRpm == null)
                return default;

            if (SelectedMotorNominalRpm?.Value <= 0 || SelectedMotorHp?.Value <= 0)
                return default;

            // Build the model data needed for the FE calc tool
            var feiInputs = new FanEnergyIndexWithMotorInputs 
            {
                Cfm = CfmPerFan,
                TotalStaticPressure = _inputs.TotalStaticPressure,
                BHP = BrakeHp,
                Altitude = _inputs.Altitude,
                OperatingTemperature = _inputs.OperatingTemp,

                // Specific Motor HP
                MotorPower = SelectedMotorHp.Value,
                NominalRpm = SelectedMotorNominalRpm.Value,
                QuantityMotors = _inputs.Quantity
            };

            var tool = new FanEnergyIndexCalculator<FanEnergyIndexWithMotorOutput>(feiInputs);
            var feiResults = tool.Calculate();

            return feiResults.FanElectricalIndex;
        }

        /// <summary>
        /// Needs no selection: it always runs from the fan's own airflow, pressure, brake HP, wheel
        /// size and site conditions.
        /// </summary>
        private double? CalculateBareFanFei()
        {
            // Build the model data needed for the FE calc tool
            var feiInputs = new FanEnergyIndexWithoutMotorInputs 
            {
                Cfm = CfmPerFan,
                TotalStaticPressure = _inputs.TotalStaticPressure,
                BHP = BrakeHp,
                WheelSize = Size,
                Altitude = _inputs.Altitude,
                OperatingTemperature = _inputs.OperatingTemp,
            };

            var tool = new FanEnergyIndexCalculator<FanEnergyIndexWithoutMotorOutput>(feiInputs);
            var feiResults = tool.Calculate();

            return feiResults.FanElectricalIndex;
        }

        /// <summary>
        /// Chooses the calculation by wiring code. Any other code yields null, which UpdateFei
        /// treats as no FEI.
        /// </summary>
        private double? CalculateFei()
        {
            return MotorWiring switch
            {
                MotorWiringCode.BareFan => CalculateBareFanFei(),
                MotorWiringCode.FanReferenceWithMotor => CalculateReferenceMotorFei(),
                MotorWiringCode.Vfd => CalculateVfdFei(),
                _ => default,
            };
        }

        /// <summary>
        /// Stores the FEI truncated, not rounded, to two decimals, so 1.239 becomes 1.23. A null
        /// result clears FanEnergyIndex. On both paths the comparison flag is announced explicitly,
        /// because it has no setter of its own.
        /// </summary>
        public void UpdateFei()
        {
            var feiValue = CalculateFei();
            if (feiValue == null)
            {
                FanEnergyIndex = default;
                RaisePropertyChanged(nameof(IsFanEnergyGreaterThanMinimum));
                return;
            }

            // Nominally truncate to second decimal precision.
            // This might change on the future if the client asks for full precision
            var roundedFei = Math.Truncate(feiValue.GetValueOrDefault() * 100) / 100;
            FanEnergyIndex = roundedFei;
            RaisePropertyChanged(nameof(IsFanEnergyGreaterThanMinimum));
        }

        public void Select()
        {
            Select(true);
        }

        public void Deselect()
        {
            Select(false);
        }

        /// <summary>
        /// The comparison flag is re-announced here as well, so listeners re-read it whenever the
        /// selection state changes.
        /// </summary>
        private void Select(bool select)
        {
            IsSelected = select;
            RaisePropertyChanged(nameof(IsFanEnergyGreaterThanMinimum));
        }
    }

    /// <summary>
    /// Sound values for one side of the fan, one per octave band from R63 to R8K. Each value raises
    /// a change notification when it is set to a different value.
    /// </summary>
    public class FanSoundResultViewModel : BindableBase
    {
        private float _r63;
        private float _r125;
        private float _r250;
        private float _r500;
        private float _r1K;
        private float _r2K;
        private float _r4K;
        private float _r8K;

        #region OCTAVE BANDS
        public float R63 { get => _r63; set => SetProperty(ref _r63, value); }
        public float R125 { get => _r125; set => SetProperty(ref _r125, value); }
        public float R250 { get => _r250; set => SetProperty(ref _r250, value); }
        public float R500 { get => _r500; set => SetProperty(ref _r500, value); }
        public float R1K { get => _r1K; set => SetProperty(ref _r1K, value); }
        public float R2K { get => _r2K; set => SetProperty(ref _r2K, value); }
        public float R4K { get => _r4K; set => SetProperty(ref _r4K, value); }
        public float R8K { get => _r8K; set => SetProperty(ref _r8K, value); }
        #endregion
    }
    #endregion
}
