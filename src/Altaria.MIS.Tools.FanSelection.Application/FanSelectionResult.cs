using Altaria.MIS.Tools.FanSelection.Core;

namespace Altaria.MIS.Tools.FanSelection.Application
{
    /// <summary>
    /// One fan size that meets the duty, with its sound and curves.
    /// </summary>
    public class FanSelectionResult
    {
        public double Size { get; set; }
        public double Rpm { get; set; }
        public double MaxRpm { get; set; }
        public double BrakeHp { get; set; }
        public double DriveHp { get; set; }
        public double StaticEfficiency { get; set; }
        public double Class { get; set; }
        public double PercentageWidth { get; set; }
        public FanSoundResult InletSound { get; } = new FanSoundResult();
        public FanSoundResult OutletSound { get; } = new FanSoundResult();
        public FanCurveOutput FanCurve { get; set; }
    }

    /// <summary>
    /// Sound power per octave band, dB, from 63 Hz to 8 kHz.
    /// </summary>
    public class FanSoundResult
    {
        public float R63 { get; set; }
        public float R125 { get; set; }
        public float R250 { get; set; }
        public float R500 { get; set; }
        public float R1K { get; set; }
        public float R2K { get; set; }
        public float R4K { get; set; }
        public float R8K { get; set; }
    }
}
