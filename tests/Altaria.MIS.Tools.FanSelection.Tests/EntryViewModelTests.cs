/*
 * Tests EntryViewModel end to end against the real fan data. RunAsync drives one selection with a
 * chosen fan type, model and wheel width, and the other tests check the rows it lists, how a
 * changed input and Cancel clear them, how motor wiring and a minimum fan energy index change each
 * row, certification by width, and that Print stops before a PDF is written. RunAsync is internal
 * so that EmbeddedChartDataEditorTests can reuse its rows.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Altaria.MIS.Tools.FanSelection.DesktopApp.ViewModels;
using Xunit;

namespace Altaria.MIS.Tools.FanSelection.Tests
{
    /// <summary>
    /// The entry screen's jobs as the view drives them: Load, set the inputs, RunSelection. The duty
    /// is 20,000 CFM over two fans at 2 in. wg unless a test says otherwise.
    /// </summary>
    public class EntryViewModelTests
    {
        /// <summary>
        /// Load must come first so the option lists are filled; the Single lookups throw if the fan
        /// type or model value is not offered.
        /// </summary>
        internal static async Task<EntryViewModel> RunAsync(string fanType = "ELPF", string model = "Select", double width = 100)
        {
            var viewModel = new EntryViewModel();
            await viewModel.Load();
            viewModel.SelectedFanType = viewModel.FanTypeOptions.Single(x => x.Value == fanType);
            viewModel.SelectedFanModel = viewModel.FanModelOptions.Single(x => x.Value == model);
            viewModel.Quantity = 2;
            viewModel.Cfm = 20000;
            viewModel.TotalStaticPressure = 2;
            viewModel.PercentageWidth = width;
            await viewModel.RunSelection();
            return viewModel;
        }

        [Fact]
        public async Task LoadFillsTheOptionsAndDefaults()
        {
            var viewModel = new EntryViewModel();
            await viewModel.Load();

            // Only two fan types are offered, and OLHE rather than ELPF is the loaded default.
            Assert.Equal(new[] { "ELPF", "OLHE" }, viewModel.FanTypeOptions.Select(x => x.Value));
            Assert.Equal("OLHE", viewModel.SelectedFanType.Value);
            // Ten model entries are offered, with Select as the default.
            Assert.Equal(10, viewModel.FanModelOptions.Count);
            Assert.Equal("Select", viewModel.SelectedFanModel.Value);
            Assert.Equal(MotorWiringCode.BareFan, viewModel.SelectedMotorWiring.Id);
            Assert.Equal(1, viewModel.Quantity);
            Assert.Equal(100, viewModel.PercentageWidth);
            Assert.Equal("Aluminum", viewModel.SelectedWheelMaterial.Value);
            Assert.False(viewModel.IsBusy);
        }

        [Fact]
        public async Task SelectListsTheSizesThatFitAndOneSizeRatesAlone()
        {
            var viewModel = await RunAsync();

            // This duty must list at least three sizes, and every row must pass the checks below,
            // among them 23 points on curve C and a bare-fan index between 0.5 and 2.
            Assert.True(viewModel.Results.Count >= 3);
            foreach (var row in viewModel.Results)
            {
                // Rpm lies between 1 and that row's own MaxRpm, and Class is 1, 2 or 3.
                Assert.InRange(row.Rpm, 1, row.MaxRpm);
                Assert.Contains(row.Class, new[] { 1d, 2d, 3d });
                Assert.True(row.BrakeHp > 0);
                Assert.InRange(row.StaticEfficiency, 40, 85);
                var bands = new[] { row.OutletSound, row.InletSound }
                    .SelectMany(x => new[] { x.R63, x.R125, x.R250, x.R500, x.R1K, x.R2K, x.R4K, x.R8K });
                // All 16 bands, outlet then inlet, must fall within 60 to 110 dB.
                Assert.All(bands, band => Assert.InRange(band, 60, 110));
                Assert.NotEmpty(row.CurveA.Points);
                Assert.NotEmpty(row.CurveB.Points);
                Assert.Equal(23, row.CurveC.Points.Count);
                Assert.InRange(row.BareFanEnergyIndex.Value, 0.5, 2);
            }

            // Model 300 rates that size alone, so exactly one row comes back.
            var rated = await RunAsync(model: "300");
            Assert.Equal(300, Assert.Single(rated.Results).Size);
        }

        [Fact]
        public async Task AnEmptyInputRunsNothingAndAChangedInputClearsTheRows()
        {
            var viewModel = await RunAsync();
            Assert.NotEmpty(viewModel.Results);

            // Changing Cfm alone empties Results without a new run, so no row is shown for inputs
            // it was not computed from.
            viewModel.Cfm = 18000;
            Assert.Empty(viewModel.Results);

            // With Cfm null, RunSelection lists nothing and IsBusy ends false.
            viewModel.Cfm = null;
            await viewModel.RunSelection();
            Assert.Empty(viewModel.Results);
            Assert.False(viewModel.IsBusy);
        }

        [Fact]
        public async Task CancelRestoresTheDefaultsAndClearsTheRows()
        {
            var viewModel = await RunAsync();
            viewModel.SelectedFanResult = viewModel.Results[0];

            // Cancel clears the rows and the picked row and puts Cfm, Quantity, fan type and model
            // back to their loaded values.
            viewModel.Cancel();

            Assert.Empty(viewModel.Results);
            Assert.Null(viewModel.SelectedFanResult);
            Assert.Null(viewModel.Cfm);
            Assert.Equal(1, viewModel.Quantity);
            Assert.Equal("OLHE", viewModel.SelectedFanType.Value);
            Assert.Equal("Select", viewModel.SelectedFanModel.Value);
        }

        [Fact]
        public async Task PickingARowMarksOnlyThatRow()
        {
            var viewModel = await RunAsync();
            // Picking row 1 and then row 0 must clear row 1's mark, leaving only the first row
            // with IsSelected true.
            viewModel.SelectedFanResult = viewModel.Results[1];
            viewModel.SelectedFanResult = viewModel.Results[0];

            Assert.Equal(new[] { true }.Concat(Enumerable.Repeat(false, viewModel.Results.Count - 1)), viewModel.Results.Select(x => x.IsSelected));
            // Under the default bare-fan wiring, FanEnergyIndex equals BareFanEnergyIndex.
            Assert.Equal(viewModel.Results[0].BareFanEnergyIndex, viewModel.Results[0].FanEnergyIndex);
            Assert.True(viewModel.IsAvailableFei);
        }

        [Fact]
        public async Task MotorWiringGivesEachRowAMotorThenAVfdIndex()
        {
            var viewModel = await RunAsync();

            // Switching to a reference motor empties every row's index until a nominal speed is
            // picked for that row.
            viewModel.SelectedMotorWiring = viewModel.MotorWiringOptions.Single(x => x.Id == MotorWiringCode.FanReferenceWithMotor);
            Assert.All(viewModel.Results, row => Assert.Null(row.FanEnergyIndex));
            foreach (var row in viewModel.Results)
            {
                // Once 1800 rpm is picked, every offered motor horsepower is at least the row's
                // brake horsepower and the row has an index between 0.5 and 2.
                row.SelectedMotorNominalRpm = row.NominalRpmCollection.Single(x => x.Value == 1800);
                Assert.All(row.MotorHpCollection, hp => Assert.True(hp.Value >= row.BrakeHp));
                Assert.InRange(row.FanEnergyIndex.Value, 0.5, 2);
            }
            var motorIndexes = viewModel.Results.Select(x => x.FanEnergyIndex.Value).ToArray();

            // With a VFD each row offers 1 or 2 drives, its picked VFD size is at least twice the
            // motor horsepower, and its index is no higher than the motor-only index kept in
            // motorIndexes.
            viewModel.SelectedMotorWiring = viewModel.MotorWiringOptions.Single(x => x.Id == MotorWiringCode.Vfd);
            Assert.All(viewModel.Results, row => Assert.Equal(new[] { 1, 2 }, row.VfdQuantityCollection));
            Assert.All(viewModel.Results, row => Assert.True(row.SelectedVfdHp.Value >= row.SelectedMotorHp.Value * 2));
            Assert.All(viewModel.Results.Zip(motorIndexes), x => Assert.InRange(x.First.FanEnergyIndex.Value, 0.5, x.Second));
        }

        [Fact]
        public async Task EachRowSaysWhetherItsIndexReachesTheMinimum()
        {
            var viewModel = await RunAsync();
            var best = viewModel.Results.Max(x => x.FanEnergyIndex.Value);

            // With the minimum set to the highest index, only rows equal to it pass; the test
            // expects at least one row below it, as First throws otherwise.
            viewModel.MinimumFanEnergyIndex = best;

            Assert.All(viewModel.Results, row => Assert.Equal(row.FanEnergyIndex >= best, row.IsFanEnergyGreaterThanMinimum));
            var failing = viewModel.Results.First(row => !row.IsFanEnergyGreaterThanMinimum);

            // With no motor picked yet the index is empty, which passes, and the view is told so.
            bool? shown = null;
            // The handler records the flag only when its change is raised, so shown stays null if
            // the view is never told.
            failing.PropertyChanged += (_, e) =>
            {
                if (e.PropertyName == nameof(failing.IsFanEnergyGreaterThanMinimum)) shown = failing.IsFanEnergyGreaterThanMinimum;
            };
            viewModel.SelectedMotorWiring = viewModel.MotorWiringOptions.Single(x => x.Id == MotorWiringCode.FanReferenceWithMotor);
            Assert.Null(failing.FanEnergyIndex);
            Assert.True(shown);
        }

        [Fact]
        public async Task OnlyAFullWidthWheelIsCertified()
        {
            // With a 90% wheel IsCertified is false and every row carries 90 as its width; setting
            // 100 afterwards makes it true without a new run.
            var viewModel = await RunAsync(width: 90);

            Assert.False(viewModel.IsCertified);
            Assert.All(viewModel.Results, row => Assert.Equal(90, row.PercentageWidth));
            viewModel.PercentageWidth = 100;
            Assert.True(viewModel.IsCertified);
        }

        [Fact]
        public async Task PrintStopsAtTheLicenceAndWritesNoFile()
        {
            // A fresh temp .pdf name, so File.Exists below can only find a file this Print wrote.
            var fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".pdf");
            var viewModel = await RunAsync();
            // With no row picked, Print must still finish with IsBusy false.
            await viewModel.Print(fileName);
            Assert.False(viewModel.IsBusy);

            viewModel.SelectedFanResult = viewModel.Results[0];
            viewModel.ProjectNumber = "P-100";
            // Console output is captured because Print is expected to write a message containing
            // "licence" there; the old writer comes back in finally so later output is not
            // swallowed.
            var output = new StringWriter();
            var console = Console.Out;
            Console.SetOut(output);
            try
            {
                await viewModel.Print(fileName);
            }
            finally
            {
                Console.SetOut(console);
            }

            Assert.Contains("licence", output.ToString());
            Assert.False(File.Exists(fileName));
            Assert.False(viewModel.IsBusy);
        }
    }
}
