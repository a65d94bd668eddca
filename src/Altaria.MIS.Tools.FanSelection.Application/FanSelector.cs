using System;
using System.Collections.Generic;
using System.Data.SQLite;
using Altaria.MIS.Tools.FanSelection.Core;
using Altaria.MIS.Tools.FanSelection.Data.Shared;

namespace Altaria.MIS.Tools.FanSelection.Application
{
    /// <summary>
    /// Runs a selection through Core: Fan.FAN lists the sizes that meet the duty, sizes that
    /// StallValidator says will stall are left out, and each remaining size gets its sound and
    /// curves. Core keeps its working values in shared fields, so one selection runs at a time.
    /// </summary>
    public class FanSelector
    {
        private const string DriveLetter = "C";

        /// <summary>
        /// FanSelect and FanRate fill columns 0 to 13 of a FanInformation row.
        /// </summary>
        private const int FanInformationColumns = 14;

        public IEnumerable<FanSelectionResult> Select(FanSelectionInputs inputs)
        {
            var fanQuantity = inputs.QuantityHigh * inputs.QuantityWide;
            var fan = new Fan();
            // One row for every fan type and size, so a "Select" run has room for all it lists.
            var fanInformation = new object[FanDataDb.Instance.GetRecordset("select PK from fandat_s").TotalRows, FanInformationColumns];
            fan.FAN(DriveLetter, (float)inputs.Cfm, (float)inputs.TotalStaticPressure, (float)inputs.OperatingTemp,
                (float)inputs.Altitude, inputs.WheelMaterial, inputs.FanType, inputs.WheelModel, inputs.FanSpeed,
                inputs.WheelPercentageWidth.ToString(), inputs.InletVanes ? "Yes" : "No", inputs.OutletSound ? "YES" : "NO",
                fanInformation, fanQuantity);

            var results = new List<FanSelectionResult>();
            for (var row = 0; row < fanInformation.GetLength(0) && fanInformation[row, 0] != null; row++)
            {
                var result = new FanSelectionResult
                {
                    Size = Convert.ToDouble(fanInformation[row, 1]),
                    Rpm = Convert.ToDouble(fanInformation[row, 3]),
                    Class = Convert.ToDouble(fanInformation[row, 4]),
                    MaxRpm = Convert.ToDouble(fanInformation[row, 5]),
                    BrakeHp = Convert.ToDouble(fanInformation[row, 6]),
                    DriveHp = Convert.ToDouble(fanInformation[row, 7]),
                    StaticEfficiency = Convert.ToDouble(fanInformation[row, 8]),
                    PercentageWidth = Convert.ToDouble(fanInformation[row, 10])
                };
                if (StallValidator.Validate(inputs.Cfm, inputs.TotalStaticPressure, inputs.FanType, result.Size, result.PercentageWidth, fanQuantity))
                {
                    continue;
                }

                CalculateSound(fan, fanInformation[row, 0], inputs.FanType, fanQuantity, result);
                result.FanCurve = FanCurveTool.Calculate(new FanCurveInputs
                {
                    FanType = inputs.FanType == "Optiline HE" ? "OLHE" : inputs.FanType,
                    FanSize = (int)result.Size,
                    FanRPM = (int)result.Rpm,
                    FanClass = (int)result.Class,
                    WheelWidth = result.PercentageWidth,
                    CFM = inputs.Cfm,
                    StaticPressure = inputs.TotalStaticPressure,
                    FanQty = fanQuantity,
                    Altitude = inputs.Altitude,
                    Temperature = inputs.OperatingTemp
                });
                results.Add(result);
            }

            return results;
        }

        /// <summary>
        /// Outlet and inlet bands at the row's speed, with the diameters and sound reference of the
        /// listed fandat_s row.
        /// </summary>
        private static void CalculateSound(Fan fan, object pk, string fanType, int fanQuantity, FanSelectionResult result)
        {
            using var connection = FanDataDb.Instance.CreateOpenConnection();
            using var command = new SQLiteCommand("select Dia, RefDia, RefDia2, RefDia3, Ref from fandat_s where PK = @pk", connection);
            command.Parameters.AddWithValue("@pk", pk);
            using var reader = command.ExecuteReader();
            reader.Read();

            var outlet = new object[8];
            var inlet = new object[8];
            fan.SoundCalc(DriveLetter, "YES", (float)result.Rpm, fanType, Convert.ToSingle(reader["Ref"]), outlet, inlet,
                Convert.ToSingle(reader["Dia"]), (float)result.Size, Convert.ToSingle(reader["RefDia"]),
                Convert.ToSingle(reader["RefDia2"]), Convert.ToSingle(reader["RefDia3"]), fanQuantity);
            SetBands(result.OutletSound, outlet);
            SetBands(result.InletSound, inlet);
        }

        private static void SetBands(FanSoundResult sound, object[] bands)
        {
            sound.R63 = Convert.ToSingle(bands[0]);
            sound.R125 = Convert.ToSingle(bands[1]);
            sound.R250 = Convert.ToSingle(bands[2]);
            sound.R500 = Convert.ToSingle(bands[3]);
            sound.R1K = Convert.ToSingle(bands[4]);
            sound.R2K = Convert.ToSingle(bands[5]);
            sound.R4K = Convert.ToSingle(bands[6]);
            sound.R8K = Convert.ToSingle(bands[7]);
        }
    }
}
