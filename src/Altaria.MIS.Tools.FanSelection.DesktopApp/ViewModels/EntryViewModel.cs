/*
 * Backs the fan selection entry screen. It holds the duty inputs and drop-down choices, runs the
 * fan selector with them, and turns each selector result into a FanResultViewModel carrying sound
 * bands, curves and a bare-fan energy index. It also exports the chosen result to a PDF report.
 * Load must run first, because it fills the option collections and sets the defaults;
 * RunSelection, the motor wiring logic and the reset methods all read those collections. Changing
 * quantity, flow, pressure, temperature, altitude, width or fan model clears Results, while motor
 * wiring and minimum energy index changes are pushed into every row already in Results.
 */
using Altaria.MIS.Tools.FanSelection.Application;
using Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Report;
using Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared;
using Altaria.MIS.Tools.SelectionTools.FEI.Contracts;
using Altaria.MIS.Tools.SelectionTools.FEI.Core;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.ViewModels
{
    /// <summary>
    /// Setters use the bool returned by SetProperty to run side effects only when the value
    /// changed, so assigning an equal value triggers no reset, reload or wiring update.
    /// </summary>
    public class EntryViewModel: BindableBase
    {
        #region fields
        private bool _isBusy;
        private string _projectName;
        private string _projectNumber;
        private string _unitTag;
        private int? _quantity;
        private double? _cfm;
        private double? _totalStaticPressure;
        private double? _operatingTemp;
        private double? _altitude;
        private double? _percentageWidth;
        /// <summary>
        /// Stays 0 until Load or a reset assigns 1. Every result row created in Convert copies the
        /// current value.
        /// </summary>
        private double _minimumFanEnergyIndex;
        /// <summary>
        /// Holds the raw result of the last width check in RunSelection. The public getter also
        /// requires a selected result before it reports true.
        /// </summary>
        private bool _isAvailableFei;
        private DutyType _selectedDutyType;
        private WheelMaterial _selectedWheelMaterial;
        private FanType _selectedFanType;
        private FanModel _selectedFanModel;
        private FanSpeed _selectedFanSpeed;
        private YesNo _selectedInletVanes;
        private YesNo _selectedOutletSound;
        private YesNo _selectedInletSound;
        private MotorWiring _selectedMotorWiring;
        private FanResultViewModel _selectedFanResult;
        /// <summary>
        /// Maps the fan type value chosen in the drop-down to the name sent to the selector. ELPF
        /// and QF map to themselves. A key missing from the map makes FirstOrDefault return a
        /// default pair, whose Value is null.
        /// </summary>
        private readonly Dictionary<string, string> _dictionaryFanType = new Dictionary<string, string>
        {
            { "ELPF", "ELPF" },
            { "QF", "QF" },
            { "OLHE", "Optiline HE" }
        };

        /// <summary>
        /// Master list of wheel sizes per fan type, filtered into FanModelOptions. The first entry
        /// has an empty WheelType, so every filter keeps it as the leading "Select" placeholder.
        /// With ELPF the filtered list holds 16 entries, and with OLHE it holds 10. All entries
        /// share Id -1, so entries are told apart only by Value and WheelType.
        /// </summary>
        private readonly List<FanModel> _fanModelList = new List<FanModel>
        {
            new FanModel{Id=-1, Value="Select", IsDefault=true, WheelType=""},

            //OLHE
            new FanModel{Id=-1, Value="165", IsDefault=false, WheelType="OLHE"},
            new FanModel{Id=-1, Value="182", IsDefault=false, WheelType="OLHE"},
            new FanModel{Id=-1, Value="200", IsDefault=false, WheelType="OLHE"},
            new FanModel{Id=-1, Value="222", IsDefault=false, WheelType="OLHE"},
            new FanModel{Id=-1, Value="245", IsDefault=false, WheelType="OLHE"},
            new FanModel{Id=-1, Value="270", IsDefault=false, WheelType="OLHE"},
            new FanModel{Id=-1, Value="300", IsDefault=false, WheelType="OLHE"},
            new FanModel{Id=-1, Value="330", IsDefault=false, WheelType="OLHE"},
            new FanModel{Id=-1, Value="365", IsDefault=false, WheelType="OLHE"},
            //ELPF
            new FanModel{Id=-1, Value="150", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="165", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="182", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="200", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="222", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="245", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="270", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="300", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="330", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="365", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="402", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="445", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="490", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="542", IsDefault=false, WheelType="ELPF"},
            new FanModel{Id=-1, Value="600", IsDefault=false, WheelType="ELPF"}
        };
        #endregion

        /// <summary>
        /// The collections are created once and their properties are get-only, so bindings always
        /// point at the same instances. Load and ReloadFanTypeList change their contents, never the
        /// references.
        /// </summary>
        public EntryViewModel()
        {
            DutyTypeOptions = new ObservableCollection<DutyType>();
            FanTypeOptions = new ObservableCollection<FanType>();
            FanModelOptions = new ObservableCollection<FanModel>();
            FanSpeedOptions = new ObservableCollection<FanSpeed>();
            WheelMaterialOptions = new ObservableCollection<WheelMaterial>();
            InletVanesOptions = new ObservableCollection<YesNo>();
            OutletSoundOptions = new ObservableCollection<YesNo>();
            InletSoundOptions = new ObservableCollection<YesNo>();
            MotorWiringOptions = new ObservableCollection<MotorWiring>();
            Results = new ObservableCollection<FanResultViewModel>();
        }

        #region indicators
        public bool IsBusy
        {
            get => _isBusy;
            private set => SetProperty(ref _isBusy, value);
        }

        /// <summary>
        /// Print checks this, so a report can only be built from a row the user has selected.
        /// </summary>
        public bool CanPrint => SelectedFanResult != null;
        public bool IsAvailableFei
        {
            // Combines the width check made in RunSelection with having a selected row. After a
            // run at 100% width this still reads false until a row is picked.
            get => _isAvailableFei && HasSelectedFanResult;
            private set => SetProperty(ref _isAvailableFei, value);
        }

        /// <summary>
        /// Nullable Equals boxes and compares the double, so only an exact 100 counts. For example,
        /// 99.9 or a null width gives false.
        /// </summary>
        public bool IsCertified => PercentageWidth.HasValue && PercentageWidth.Equals(100d);
        #endregion

        #region static values
        /// <summary>
        /// Parameter to run selection Fan
        /// </summary>
        public int? Quantity
        {
            get => _quantity;
            set
            {
                // Any change to this selection input clears Results and, if a row was selected,
                // resets the energy index settings.
                if (!SetProperty(ref _quantity, value)) return;
                ResetOnPostSelection();
            }
        }

        /// <summary>
        /// Parameter to run selection Fan
        /// </summary>
        public double? Cfm
        {
            get => _cfm;
            set
            {
                if (!SetProperty(ref _cfm, value)) return;
                ResetOnPostSelection();
            }
        }

        /// <summary>
        /// Parameter for bill of materials
        /// </summary>
        public string ProjectName
        {
            get => _projectName;
            set => SetProperty(ref _projectName, value);
        }

        /// <summary>
        /// Parameter for bill of materials
        /// </summary>
        public string ProjectNumber
        {
            get => _projectNumber;
            set => SetProperty(ref _projectNumber, value);
        }

        /// <summary>
        /// Parameter for bill of materials
        /// </summary>
        public string UnitTag
        {
            get => _unitTag;
            set => SetProperty(ref _unitTag, value);
        }

        /// <summary>
        /// Parameter to run selection Fan
        /// </summary>
        public double? TotalStaticPressure
        {
            get => _totalStaticPressure;
            set
            {
                if (!SetProperty(ref _totalStaticPressure, value)) return;
                ResetOnPostSelection();
            }
        }

        /// <summary>
        /// Parameter to run selection Fan
        /// </summary>
        public double? OperatingTemp
        {
            get => _operatingTemp;
            set
            {
                if (!SetProperty(ref _operatingTemp, value)) return;
                ResetOnPostSelection();
            }
        }

        /// <summary>
        /// Parameter to run selection Fan
        /// </summary>
        public double? Altitude
        {
            get => _altitude;
            set
            {
                if (!SetProperty(ref _altitude, value)) return;
                ResetOnPostSelection();
            }
        }

        /// <summary>
        /// Parameter to run selection Fan
        /// </summary>
        public double? PercentageWidth
        {
            get => _percentageWidth;
            set
            {
                if (!SetProperty(ref _percentageWidth, value)) return;
                // IsCertified is computed from this value, so the binding has to be told
                // explicitly that it changed.
                RaisePropertyChanged(nameof(IsCertified));
                ResetOnPostSelection();
            }
        }
        #endregion

        #region static values - drop down options
        /// <summary>
        /// Parameter to run selection Fan:
        /// nullable
        /// </summary>
        public DutyType SelectedDutyType
        {
            get => _selectedDutyType;
            set => SetProperty(ref _selectedDutyType, value);
        }

        /// <summary>
        /// Parameter to run selection Fan
        /// nullable
        /// </summary>
        public WheelMaterial SelectedWheelMaterial
        {
            get => _selectedWheelMaterial;
            set => SetProperty(ref _selectedWheelMaterial, value);
        }

        /// <summary>
        /// Parameter to run selection Fan
        /// nullable
        /// </summary>
        public FanType SelectedFanType
        {
            get => _selectedFanType;
            set
            {
                // A new fan type rebuilds the model list. That replaces SelectedFanModel with the
                // placeholder, and this in turn clears Results.
                if (SetProperty(ref _selectedFanType, value))
                {
                    ReloadFanTypeList();
                }
            }
        }

        /// <summary>
        /// Parameter to run selection Fan
        /// nullable
        /// </summary>
        public FanModel SelectedFanModel
        {
            get => _selectedFanModel;
            set
            {
                // A new wheel size invalidates the current results, in the same way as the numeric
                // inputs.
                if (!SetProperty(ref _selectedFanModel, value)) return;
                ResetOnPostSelection();
            }
        }

        /// <summary>
        /// Parameter for selection and calculation of FEI/OFSO
        /// </summary>
        public MotorWiring SelectedMotorWiring
        {
            get => _selectedMotorWiring;
            set
            {
                // The per-row changes run first, and only then are the enable flags raised, so the
                // UI reads flags that match the rows' new state.
                if (!SetProperty(ref _selectedMotorWiring, value)) return;
                OnMotorWiringChanged();
                RaisePropertyChanged(nameof(IsMotorEnabled));
                RaisePropertyChanged(nameof(IsVfdEnabled));
            }
        }

        /// <summary>
        /// Returns the variables set by the user on the additional calculations
        /// </summary>
        /// <returns></returns>
        private AdditionalFeiInput GetAdditionalFeiInput()
        {
            // Builds the extra energy index input from the current wiring code, with the VFD
            // quantity fixed at 0.
            var additional = new AdditionalFeiInput
            {
                MotorWiring = _selectedMotorWiring.Id,
                VfdQuantity = 0
            };

            return additional;
        }

        /// <summary>
        /// Defines and updates the FEI/OFSO calculation flow based on the motor configuration.
        /// </summary>
        private void OnMotorWiringChanged()
        {
            // The three codes are checked independently. A bare fan turns off both motor and VFD
            // on every row. A fan with a reference motor only turns off the VFD; motors are not
            // re-enabled here. The VFD code only enables the VFD.
            if (_selectedMotorWiring.Id == MotorWiringCode.BareFan)
            {
                DisableMotors();
                DisableVfd();
            }

            if (_selectedMotorWiring.Id == MotorWiringCode.FanReferenceWithMotor)
            {
                DisableVfd();
            }

            if (_selectedMotorWiring.Id == MotorWiringCode.Vfd)
            {
                EnableVfd();
            }

            // Runs for every wiring change, so each row ends up holding the newly selected code
            // whichever branch ran.
            UpdateMotorWiring();
        }

        /// <summary>
        /// Updates the motor wiring of every result kept on the grid
        /// </summary>
        private void UpdateMotorWiring()
        {
            foreach (var item in Results)
            {
                // Each row receives only the code; the enable and disable calls above handle that
                // row's motor and VFD state.
                item.MotorWiring = _selectedMotorWiring.Id;
            }
        }

        private void DisableMotors()
        {
            foreach (var item in Results)
            {
                item.DisableMotor();
            }
        }

        private void EnableVfd()
        {
            foreach (var item in Results)
            {
                item.EnableVfd();
            }
        }

        private void DisableVfd()
        {
            foreach (var item in Results)
            {
                item.DisableVfd();
            }
        }

        /// <summary>
        /// Parameter for performance on the wheel
        /// nullable
        /// </summary>
        public FanSpeed SelectedFanSpeed
        {
            get => _selectedFanSpeed;
            set => SetProperty(ref _selectedFanSpeed, value);
        }

        /// <summary>
        /// Parameter for performance on the wheel
        /// nullable
        /// </summary>
        public YesNo SelectedInletVanes
        {
            get => _selectedInletVanes;
            set => SetProperty(ref _selectedInletVanes, value);
        }

        /// <summary>
        /// Parameter for noise in the sound table
        /// </summary>
        public YesNo SelectedOutletSound
        {
            get => _selectedOutletSound;
            set => SetProperty(ref _selectedOutletSound, value);
        }

        /// <summary>
        /// Parameter for noise in the sound table
        /// </summary>
        public YesNo SelectedInletSound
        {
            get => _selectedInletSound;
            set => SetProperty(ref _selectedInletSound, value);
        }

        public double MinimumFanEnergyIndex
        {
            get => _minimumFanEnergyIndex;
            set
            {
                // Only a real change is pushed to the rows. Setting 1 when the value is already 1
                // leaves rows untouched.
                if (SetProperty(ref _minimumFanEnergyIndex, value))
                {
                    UpdateMinimumFanEnergyIndex();
                }
            }
        }

        private void UpdateMinimumFanEnergyIndex()
        {
            foreach (var item in Results)
            {
                item.MinimumFanEnergyIndex = _minimumFanEnergyIndex;
            }
        }

        public FanResultViewModel SelectedFanResult
        {
            get => _selectedFanResult;
            set
            {
                // The dependent flags are raised first. Then every row is deselected before the
                // new one is selected, so at most one row is marked at a time. Its energy index is
                // then recalculated. Setting null deselects all rows and selects none.
                if (SetProperty(ref _selectedFanResult, value))
                {
                    RaisePropertyChanged(nameof(HasSelectedFanResult));
                    RaisePropertyChanged(nameof(IsAvailableFei));
                    RaisePropertyChanged(nameof(IsMotorEnabled));
                    RaisePropertyChanged(nameof(IsVfdEnabled));
                    Deselect();
                    SelectedFanResult?.Select();
                    SelectedFanResult?.UpdateFei();
                }
            }
        }

        private void Deselect()
        {
            foreach (var item in Results)
            {
                item.Deselect();
            }
        }

        public bool HasSelectedFanResult => SelectedFanResult != null;

        /// <summary>
        /// A motor is editable only with a selected row and a wiring code that includes a motor,
        /// meaning the reference motor or the VFD code.
        /// </summary>
        public bool IsMotorEnabled => HasSelectedFanResult
                                && (SelectedMotorWiring.Id == MotorWiringCode.FanReferenceWithMotor
                                || SelectedMotorWiring.Id == MotorWiringCode.Vfd);

        /// <summary>
        /// The VFD is editable only with a selected row and the VFD wiring code.
        /// </summary>
        public bool IsVfdEnabled => HasSelectedFanResult
                                 && SelectedMotorWiring.Id == MotorWiringCode.Vfd;
        #endregion

        public ObservableCollection<DutyType> DutyTypeOptions { get; }
        public ObservableCollection<WheelMaterial> WheelMaterialOptions { get; }
        public ObservableCollection<FanType> FanTypeOptions { get; }
        public ObservableCollection<FanModel> FanModelOptions { get; }
        public ObservableCollection<MotorWiring> MotorWiringOptions { get; }
        public ObservableCollection<FanSpeed> FanSpeedOptions { get; }
        public ObservableCollection<YesNo> InletVanesOptions { get; }
        public ObservableCollection<YesNo> OutletSoundOptions { get; }
        public ObservableCollection<YesNo> InletSoundOptions { get; }
        public ObservableCollection<FanResultViewModel> Results { get; }

        #region private methods
        /// <summary>
        /// Converts the result from the application to the view model class
        /// </summary>
        /// <param name="results"></param>
        /// <returns></returns>
        private IEnumerable<FanResultViewModel> Convert(IEnumerable<FanSelectionResult> results)
        {
            // LINQ Select is deferred, so each conversion runs when the caller enumerates the
            // sequence. It reads the input properties as they are at that moment.
            return results.Select(Convert);
        }
        /// <summary>
        /// Converts the result from the application to the view model class
        /// </summary>
        /// <param name="result"></param>
        /// <returns></returns>
        private FanResultViewModel Convert(FanSelectionResult result)
        {

            // Null inputs become 0 here, so the row always receives plain numbers.
            var ui = new FanUIInput()
            {
                Cfm = Cfm ?? 0,
                TotalStaticPressure = TotalStaticPressure ?? 0,
                OperatingTemp = OperatingTemp ?? 0,
                Altitude = Altitude ?? 0,
                Quantity = Quantity ?? 0
            };

            // Each row gets freshly built option arrays, so no two rows share the same motor or
            // VFD option objects.
            FanResultViewModel vm = new FanResultViewModel(ui, GetMotorNominalRPMs(), GetMotorHPs(), GetVfdHPs())
            {
                Size = (int)result.Size,
                Rpm = result.Rpm,
                MaxRpm = result.MaxRpm,
                BrakeHp = result.BrakeHp,
                DriveHp = result.DriveHp,
                StaticEfficiency = result.StaticEfficiency,
                Class = result.Class,
                PercentageWidth = result.PercentageWidth,
                MinimumFanEnergyIndex = MinimumFanEnergyIndex
            };

            // The flow is split evenly across the fans and truncated by the int cast. For example,
            // 10000 cfm over 3 fans gives 3333.33, stored as 3333.
            vm.CfmPerFan = (int)(Cfm.GetValueOrDefault() / Quantity.GetValueOrDefault());
            // New rows start as bare fans, whatever wiring is currently selected. RunSelection
            // resets the wiring to the default before converting, which keeps the rows and the
            // selector in step.
            vm.MotorWiring = MotorWiringCode.BareFan;

            //audio
            vm.InletSound.R63 = result.InletSound.R63;
            vm.InletSound.R125 = result.InletSound.R125;
            vm.InletSound.R250 = result.InletSound.R250;
            vm.InletSound.R500 = result.InletSound.R500;
            vm.InletSound.R1K = result.InletSound.R1K;
            vm.InletSound.R2K = result.InletSound.R2K;
            vm.InletSound.R4K = result.InletSound.R4K;
            vm.InletSound.R8K = result.InletSound.R8K;
            vm.OutletSound.R63 = result.OutletSound.R63;
            vm.OutletSound.R125 = result.OutletSound.R125;
            vm.OutletSound.R250 = result.OutletSound.R250;
            vm.OutletSound.R500 = result.OutletSound.R500;
            vm.OutletSound.R1K = result.OutletSound.R1K;
            vm.OutletSound.R2K = result.OutletSound.R2K;
            vm.OutletSound.R4K = result.OutletSound.R4K;
            vm.OutletSound.R8K = result.OutletSound.R8K;
            //audio

            //chart
            vm.CurveA = result.FanCurve.CFM_SP;
            // CurveA to CurveC take the flow-pressure, flow-brake-horsepower and system curves in
            // that order. Print copies them back into the report in the same order.
            vm.CurveB = result.FanCurve.CFM_BHP;
            vm.CurveC = result.FanCurve.SystemCurve;
            //chart

            //FEI
            var fanElectricalInput = new FanEnergyIndexWithoutMotorInputs();
            // The per-fan flow is floored to match the integer CfmPerFan above. With 10000 cfm and
            // 3 fans, both hold 3333.
            fanElectricalInput.Cfm = Math.Floor(Cfm.GetValueOrDefault() / Quantity.GetValueOrDefault());
            fanElectricalInput.TotalStaticPressure = TotalStaticPressure.GetValueOrDefault();
            fanElectricalInput.BHP = vm.BrakeHp;
            fanElectricalInput.WheelSize = vm.Size;
            fanElectricalInput.Altitude = Altitude.GetValueOrDefault();
            fanElectricalInput.OperatingTemperature = OperatingTemp.GetValueOrDefault();

            // The bare-fan index is computed from per-fan flow, pressure, brake horsepower, wheel
            // size, altitude and temperature, with no motor data.
            FanEnergyIndexWithoutMotorOutput feiOutput = new FanEnergyIndexCalculator<FanEnergyIndexWithoutMotorOutput>(fanElectricalInput).Calculate();

            // Truncates to two decimals instead of rounding. For example, 1.2789 becomes 127.89,
            // then 127, then 1.27.
            vm.BareFanEnergyIndex = Math.Truncate(feiOutput.FanElectricalIndex * 100) / 100;
            //FEI

            return vm;
        }

        /// <summary>
        /// Provides all motor RPM sizes available and defined for the selection
        /// </summary>
        /// <returns></returns>
        private MotorRpm[] GetMotorNominalRPMs()
        {
            // The first entry is a "Select" placeholder with Id and Value -1, marked as the
            // default. Real speeds have positive Ids and matching values.
            var motors = new List<MotorRpm>
            {
                new MotorRpm { Id = -1, Description = "Select", Value = -1 , IsDefault = true},
                new MotorRpm { Id = 1, Description = "900", Value = 900, IsDefault = false },
                new MotorRpm { Id = 2, Description = "1200", Value = 1200, IsDefault = false },
                new MotorRpm { Id = 3, Description = "1800", Value = 1800, IsDefault = false },
                new MotorRpm { Id = 4, Description = "3600", Value = 3600, IsDefault = false }
            };

            return motors.ToArray();
        }

        /// <summary>
        /// Provides all motor Horsepower HP sizes available and defined for the selection
        /// </summary>
        /// <returns></returns>
        private MotorHp[] GetMotorHPs()
        {
            // Same layout as the RPM list: a -1 default placeholder followed by horsepower sizes
            // from 1 to 60.
            var motors = new List<MotorHp>
            {
                new MotorHp { Id = -1, Description = "Select", Value = -1d , IsDefault = true},
                new MotorHp { Id = 1, Description = "1", Value = 1.0d, IsDefault = false },
                new MotorHp { Id = 2, Description = "1.5", Value = 1.5, IsDefault = false },
                new MotorHp { Id = 3, Description = "2", Value = 2.0d, IsDefault = false },
                new MotorHp { Id = 4, Description = "3", Value = 3.0d, IsDefault = false },
                new MotorHp { Id = 5, Description = "5", Value = 5.0d, IsDefault = false },
                new MotorHp { Id = 6, Description = "7.5", Value = 7.5, IsDefault = false },
                new MotorHp { Id = 7, Description = "10", Value = 10.0d, IsDefault = false },
                new MotorHp { Id = 8, Description = "15", Value = 15.0d, IsDefault = false },
                new MotorHp { Id = 9, Description = "20", Value = 20.0d, IsDefault = false },
                new MotorHp { Id = 10, Description = "25", Value = 25.0d, IsDefault = false },
                new MotorHp { Id = 11, Description = "30", Value = 30.0d, IsDefault = false },
                new MotorHp { Id = 12, Description = "40", Value = 40.0d, IsDefault = false },
                new MotorHp { Id = 13, Description = "50", Value = 50.0d, IsDefault = false },
                new MotorHp { Id = 14, Description = "60", Value = 60.0d, IsDefault = false }
            };

            return motors.ToArray();
        }

        /// <summary>
        /// Provides all Horsepower HP sizes available and defined for the selection
        /// </summary>
        /// <returns></returns>
        private VfdHp[] GetVfdHPs()
        {
            // Same layout as the motor list, but the sizes run from 1 to 500 hp, so the VFD can be
            // sized above the largest motor option.
            var motors = new List<VfdHp>
            {
                new VfdHp { Id = -1, Description = "Select", Value = -1d , IsDefault = true},
                new VfdHp { Id = 1, Description = "1", Value = 1.0d, IsDefault = false },
                new VfdHp { Id = 2, Description = "1.5", Value = 1.5, IsDefault = false },
                new VfdHp { Id = 3, Description = "2", Value = 2.0d, IsDefault = false },
                new VfdHp { Id = 4, Description = "3", Value = 3.0d, IsDefault = false },
                new VfdHp { Id = 5, Description = "5", Value = 5.0d, IsDefault = false },
                new VfdHp { Id = 6, Description = "7.5", Value = 7.5, IsDefault = false },
                new VfdHp { Id = 7, Description = "10", Value = 10.0d, IsDefault = false },
                new VfdHp { Id = 8, Description = "15", Value = 15.0d, IsDefault = false },
                new VfdHp { Id = 9, Description = "20", Value = 20.0d, IsDefault = false },
                new VfdHp { Id = 10, Description = "25", Value = 25.0d, IsDefault = false },
                new VfdHp { Id = 11, Description = "30", Value = 30.0d, IsDefault = false },
                new VfdHp { Id = 12, Description = "40", Value = 40.0d, IsDefault = false },
                new VfdHp { Id = 13, Description = "50", Value = 50.0d, IsDefault = false },
                new VfdHp { Id = 14, Description = "60", Value = 60.0d, IsDefault = false },
                new VfdHp { Id = 15, Description = "75", Value = 75.0d, IsDefault = false },
                new VfdHp { Id = 16, Description = "100", Value = 100.0d, IsDefault = false },
                new VfdHp { Id = 17, Description = "125", Value = 125.0d, IsDefault = false },
                new VfdHp { Id = 18, Description = "150", Value = 150.0d, IsDefault = false },
                new VfdHp { Id = 19, Description = "200", Value = 200.0d, IsDefault = false },
                new VfdHp { Id = 20, Description = "250", Value = 250.0d, IsDefault = false },
                new VfdHp { Id = 21, Description = "300", Value = 300.0d, IsDefault = false },
                new VfdHp { Id = 22, Description = "350", Value = 350.0d, IsDefault = false },
                new VfdHp { Id = 23, Description = "400", Value = 400.0d, IsDefault = false },
                new VfdHp { Id = 24, Description = "450", Value = 450.0d, IsDefault = false },
                new VfdHp { Id = 25, Description = "500", Value = 500.0d, IsDefault = false }
            };

            return motors.ToArray();
        }
        #endregion

        #region public methods
        /// <summary>
        /// Loading all options based on configurations
        /// </summary>
        public async Task Load()
        {
            // Awaiting a completed task does not yield, so the whole method runs synchronously on
            // the caller's thread.
            await Task.CompletedTask;
            // The options are appended to the existing collections, not replaced, so each call
            // adds another copy of every entry.
            IsBusy = true;
            DutyTypeOptions.Add(new DutyType { Id = 1, Value = "Supply", IsDefault = true });
            DutyTypeOptions.Add(new DutyType { Id = 2, Value = "Return", IsDefault = false });
            DutyTypeOptions.Add(new DutyType { Id = 3, Value = "Exhaust", IsDefault = false });
            DutyTypeOptions.Add(new DutyType { Id = 4, Value = "Other", IsDefault = false });

            WheelMaterialOptions.Add(new WheelMaterial { Id = 1, Value = "Steel" });
            WheelMaterialOptions.Add(new WheelMaterial { Id = 2, Value = "Aluminum" });

            FanTypeOptions.Add(new FanType { Id = 2, Value = "ELPF", IsDefault = false });
            FanTypeOptions.Add(new FanType { Id = 5, Value = "OLHE", IsDefault = true });

            // The model list starts filtered for OLHE plus the placeholder, matching the default
            // fan type chosen further down.
            foreach (FanModel item in _fanModelList.FindAll(x => x.WheelType.Equals("OLHE") || x.WheelType.Equals("")))
            {
                FanModelOptions.Add(item);
            }

            FanSpeedOptions.Add(new FanSpeed { Id = 1, Value = "Belt drive", IsDefault = false});
            FanSpeedOptions.Add(new FanSpeed { Id = 2, Value = "Var. width (120% - 50%)", IsDefault = false });
            FanSpeedOptions.Add(new FanSpeed { Id = 3, Value = "Var. width (105% - 50%)", IsDefault = true });
            FanSpeedOptions.Add(new FanSpeed { Id = 4, Value = "Direct drive - 1775RPM", IsDefault = false });
            FanSpeedOptions.Add(new FanSpeed { Id = 5, Value = "Direct drive - 1175RPM", IsDefault = false });
            FanSpeedOptions.Add(new FanSpeed { Id = 6, Value = "Direct drive - 875RPM", IsDefault = false });

            InletVanesOptions.Add(new YesNo { Id = 1, Value = "NO", BooleanValue = false });
            InletVanesOptions.Add(new YesNo { Id = 2, Value = "YES", BooleanValue = true });

            OutletSoundOptions.Add(new YesNo { Id = 1, Value = "NO", BooleanValue = false, IsDefault = false });
            OutletSoundOptions.Add(new YesNo { Id = 2, Value = "YES", BooleanValue = true, IsDefault = true });

            InletSoundOptions.Add(new YesNo { Id = 1, Value = "NO", BooleanValue = false, IsDefault = false });
            InletSoundOptions.Add(new YesNo { Id = 2, Value = "YES", BooleanValue = true, IsDefault = true });

            MotorWiringOptions.Add(new MotorWiring { Id = MotorWiringCode.BareFan, Value = "Bare Fan", IsDefault = true });
            MotorWiringOptions.Add(new MotorWiring { Id = MotorWiringCode.FanReferenceWithMotor, Value = "Fan with reference Motor", IsDefault = false });
            MotorWiringOptions.Add(new MotorWiring { Id = MotorWiringCode.Vfd, Value = "Fan with Reference Motor/VFD", IsDefault = false });

            // IsBusy is cleared before the defaults are assigned, so the setter side effects below
            // run with the view no longer busy.
            IsBusy = false;

            // Each assignment here runs its setter. Quantity, temperature and width clear Results,
            // which is empty at this point anyway.
            Quantity = 1;
            OperatingTemp = 70;
            Altitude = 0;
            PercentageWidth = 100;
            MinimumFanEnergyIndex = 1;
            SelectedDutyType = DutyTypeOptions.FirstOrDefault();
            SelectedWheelMaterial = WheelMaterialOptions.LastOrDefault();
            // Picks the entry flagged as default, OLHE. Because it differs from the initial null,
            // ReloadFanTypeList runs and selects the model placeholder, which makes the next line
            // reassign the same item with no effect.
            SelectedFanType = FanTypeOptions.FirstOrDefault(x => x.IsDefault);
            SelectedFanModel = FanModelOptions.FirstOrDefault(x => x.IsDefault);
            SelectedFanSpeed = FanSpeedOptions.FirstOrDefault(x => x.IsDefault);
            SelectedInletVanes = InletVanesOptions.FirstOrDefault();
            SelectedOutletSound = OutletSoundOptions.FirstOrDefault(x => x.IsDefault);
            SelectedInletSound = InletSoundOptions.FirstOrDefault(x => x.IsDefault);
            SelectedMotorWiring = MotorWiringOptions.FirstOrDefault(x => x.IsDefault);
        }

        /// <summary>
        /// Apply the set of inputs for the visualization of FEI/OFSO values and select a FAN to proceed to the next step.
        /// </summary>
        /// <returns></returns>
        public async Task RunSelection()
        {
            // Completes synchronously, so Results is cleared on the caller's thread before
            // anything else happens.
            await Task.CompletedTask;

            // Old rows and the energy index settings are cleared even if the guard below fails,
            // leaving the grid empty rather than showing rows from stale inputs.
            Results.Clear();
            ResetFeiConfiguration();

            // Every numeric input and most choices must be set before the selector runs. The fan
            // model and inlet sound are not checked here, and a failed check just leaves Results
            // empty.
            if (SelectedDutyType != null
                && Quantity != null
                && Cfm != null
                && TotalStaticPressure != null
                && Altitude != null
                && PercentageWidth != null
                && OperatingTemp != null
                && SelectedWheelMaterial != null
                && SelectedFanType != null
                && SelectedFanSpeed != null
                && SelectedInletVanes != null
                && SelectedOutletSound != null)
            {
                var fanSelector = new FanSelector();
                // The selector receives one fan high and Quantity fans wide. The fan type goes
                // through the dictionary, so OLHE is sent under its mapped name, and the casts
                // rely on the null checks above.
                var inputs = new FanSelectionInputs
                {
                    QuantityHigh = 1,
                    QuantityWide = (int)Quantity,
                    Cfm = (double)Cfm,
                    TotalStaticPressure = (double)TotalStaticPressure,
                    OperatingTemp = (double)OperatingTemp,
                    Altitude = (double)Altitude,
                    WheelMaterial = SelectedWheelMaterial.Value,
                    FanType = _dictionaryFanType.FirstOrDefault(x => x.Key == SelectedFanType.Value).Value,
                    WheelModel = SelectedFanModel.Value,
                    FanSpeed = SelectedFanSpeed.Value,
                    InletVanes = SelectedInletVanes.BooleanValue,
                    OutletSound = SelectedOutletSound.BooleanValue,
                    WheelPercentageWidth = PercentageWidth.GetValueOrDefault(),
                };
                // Energy index work is allowed only at exactly 100% width, the same test
                // IsCertified uses.
                IsAvailableFei = PercentageWidth.HasValue && PercentageWidth.Equals(100d);

                // At any other width the wiring returns to bare fan and the minimum index returns
                // to 1, so no motor settings carry over into rows that cannot use them.
                if (!IsAvailableFei)
                {
                    SelectedMotorWiring = MotorWiringOptions.FirstOrDefault(x => x.IsDefault);
                    MinimumFanEnergyIndex = 1;
                }

                IsBusy = true;
                IEnumerable<FanSelectionResult> selected;
                try
                {
                    // The selector runs on a pool thread. The await then resumes on the captured
                    // context, so Results is filled on the thread that started the run.
                    selected = await Task.Run(() => fanSelector.Select(inputs));
                }
                finally
                {
                    // Also cleared when Select throws, so a later run or print is not blocked.
                    IsBusy = false;
                }
                // Conversion happens here, as Convert enumerates the selector output, using the
                // inputs as they are after the await.
                Results.AddRange(Convert(selected));
            }
        }

        /// <summary>
        /// Reset all options to the initial default configuration
        /// </summary>
        public void ResetSelection()
        {
            // Each assignment runs its setter, so the numeric and model resets clear Results
            // several times over. The final Clear covers the duty, material and sound choices,
            // which do not clear on their own.
            ProjectName = null;
            ProjectNumber = null;
            UnitTag = string.Empty;
            Cfm = null;
            TotalStaticPressure = null;
            OperatingTemp = 70;
            Altitude = 0;
            PercentageWidth = 100;
            Quantity = 1;
            MinimumFanEnergyIndex = 1;
            SelectedDutyType = DutyTypeOptions.FirstOrDefault();
            SelectedWheelMaterial = WheelMaterialOptions.LastOrDefault();
            SelectedFanType = FanTypeOptions.FirstOrDefault(x => x.IsDefault);
            // Takes the first entry, which is the placeholder because the filtered list always
            // starts with it.
            SelectedFanModel = FanModelOptions.FirstOrDefault();
            SelectedFanSpeed = FanSpeedOptions.FirstOrDefault(x => x.IsDefault);
            SelectedInletVanes = InletVanesOptions.FirstOrDefault();
            SelectedOutletSound = OutletSoundOptions.FirstOrDefault(x => x.IsDefault);
            SelectedInletSound = InletSoundOptions.FirstOrDefault(x => x.IsDefault);
            SelectedMotorWiring = MotorWiringOptions.FirstOrDefault(x => x.IsDefault);
            // Clearing the selection first deselects every row and drops the enable flags, and
            // only then are the rows removed.
            SelectedFanResult = null;
            Results.Clear();
        }

        /// <summary>
        /// Performs a reset of the results and calculations that are not aligned to the input variables
        /// </summary>
        public void ResetOnPostSelection()
        {
            // The energy index settings are reset only when a row was chosen. Without a selection
            // they are left as they are.
            if (SelectedFanResult != null)
            {
                ResetFeiConfiguration();
            }
            // Results is cleared even when it is already empty, so any input change leaves no rows
            // computed from old values.
            Results.Clear();
        }

        /// <summary>
        /// Reset the OFSO/FEI configurations
        /// </summary>
        private void ResetFeiConfiguration()
        {
            // Sets the minimum index before the wiring, so the rows' index is updated before their
            // motor and VFD states are reset. Either step is skipped when its value is already the
            // default.
            MinimumFanEnergyIndex = 1;
            SelectedMotorWiring = MotorWiringOptions.FirstOrDefault(x => x.IsDefault);
        }

        public void ReloadFanTypeList()
        {
            // Keeps models whose WheelType matches the chosen fan type value, plus the placeholder
            // with an empty WheelType. For ELPF this gives the placeholder and sizes 150 to 600.
            List<FanModel> filteredList = _fanModelList.FindAll(x => x.WheelType.Equals(SelectedFanType.Value) || x.WheelType.Equals(""));
            FanModelOptions.Clear();
            foreach (var item in filteredList)
            {
                FanModelOptions.Add(item);
            }

            // Selects the placeholder, so the user must pick a size again after every fan type
            // change.
            SelectedFanModel = FanModelOptions.FirstOrDefault(x => x.IsDefault);
        }

        /// <summary>
        /// Reset the entry configurations
        /// </summary>
        public void Cancel()
        {
            // The energy index reset runs before ResetSelection, which sets the same two values
            // again as part of the full reset.
            ResetFeiConfiguration();
            ResetSelection();
        }

        public async Task Print(string fileName)
        {
            // A busy view or a missing selection makes this a no-op, so a second export cannot
            // start while one is in progress.
            if (IsBusy) return;
            if (!CanPrint) return;
            try
            {
                IsBusy = true;
                // The spec is built from the selected row and the current inputs. Per-fan flow
                // here is plain division with no truncation, so 10000 over 3 gives 3333.33. The
                // altitude conversion rounds to the nearest integer, with halves going to the even
                // neighbour. The standard conditions repeat the operating pressure, horsepower,
                // altitude and temperature.
                var fanSpec = new FanSpec
                {
                    FanTitle = "Design",
                    FanDuty = SelectedDutyType.Value,
                    FanSize = SelectedFanResult.Size.ToString(),
                    QuantityOfFans = Quantity.Value.ToString(),
                    FanClass = SelectedFanResult.Class.ToString(),
                    MaximumRPM = SelectedFanResult.MaxRpm,
                    WheelWidth = SelectedFanResult.PercentageWidth,
                    WheelType = SelectedFanType.Value,
                    FanModel = "Plenum Fan",
                    Manufacturer = "Contoso Airflow",
                    ToolRevision = "Ver. 9.21, Nov 2020",


                    // Operating data (at chosen parameters)
                    CFMPerFan = Cfm.Value / Quantity.Value,
                    OperatingStaticPressure = TotalStaticPressure.Value,
                    OperatingBHP = SelectedFanResult.BrakeHp,
                    OperatingRPM = SelectedFanResult.Rpm.ToString(),
                    OperatingAltitude = System.Convert.ToInt32(Altitude.Value),
                    OperatingTemperature = OperatingTemp.Value,
                    OperatingEfficiency = SelectedFanResult.StaticEfficiency.ToString(),
                    OperatingFanEnergyIndex = SelectedFanResult.FanEnergyIndex.Value,

                    // Standard conditions
                    StandardStaticPressure = TotalStaticPressure.Value,
                    StandardBHP = SelectedFanResult.BrakeHp,
                    StandardAltitude = System.Convert.ToInt32(Altitude.Value),
                    StandardTemperature = OperatingTemp.Value,

                    // Outlet noise levels
                    SPO_63 = SelectedFanResult.OutletSound.R63,
                    SPO_125 = SelectedFanResult.OutletSound.R125,
                    SPO_250 = SelectedFanResult.OutletSound.R250,
                    SPO_500 = SelectedFanResult.OutletSound.R500,
                    SPO_1000 = SelectedFanResult.OutletSound.R1K,
                    SPO_2000 = SelectedFanResult.OutletSound.R2K,
                    SPO_4000 = SelectedFanResult.OutletSound.R4K,
                    SPO_8000 = SelectedFanResult.OutletSound.R8K,

                    // Inlet noise levels
                    SPI_63 = SelectedFanResult.InletSound.R63,
                    SPI_125 = SelectedFanResult.InletSound.R125,
                    SPI_250 = SelectedFanResult.InletSound.R250,
                    SPI_500 = SelectedFanResult.InletSound.R500,
                    SPI_1000 = SelectedFanResult.InletSound.R1K,
                    SPI_2000 = SelectedFanResult.InletSound.R2K,
                    SPI_4000 = SelectedFanResult.InletSound.R4K,
                    SPI_8000 = SelectedFanResult.InletSound.R8K,
                };
                // The mark flag follows the selected row's own width, so it is set only when that
                // row is at exactly 100%.
                var data = new FanSelectionData
                {
                    DesignSpec = fanSpec,
                    HasAMCAMark = SelectedFanResult.PercentageWidth.Equals(100d)
                };
                data.DesignSpec.CurveA = SelectedFanResult.CurveA;
                data.DesignSpec.CurveB = SelectedFanResult.CurveB;
                data.DesignSpec.CurveC = SelectedFanResult.CurveC;

                // The header takes the bill of materials fields as they are, including nulls, and
                // stamps the local time of the export.
                var header = new UnitHeaderData
                {
                    JobName = ProjectName,
                    JobNumber = ProjectNumber,
                    UnitTag = UnitTag,
                    Date = DateTime.Now
                };

                // The PDF is written on a pool thread. IsBusy is cleared only after the export
                // finishes, and before the file is opened.
                await Task.Run(() => PdfExportService.Instance.Export(fileName, header, data));
                IsBusy = false;

                // Shell execute opens the file with whatever the system associates with it. A
                // failure here lands in the catch after IsBusy is already cleared.
                Process.Start(new ProcessStartInfo(fileName) { UseShellExecute = true });
            }
            catch (Exception e)
            {
                // Any failure during building, export or opening clears IsBusy, so printing stays
                // possible. The exception is only written to the console and is not rethrown.
                IsBusy = false;
                Console.WriteLine(e);
            }
        }
        #endregion
    }
}
