/*
 * Motor performance row; the calculator requires exactly one row per horsepower, pole count and
 * TypePole "a" or "b", reading Poles.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels
{
    class ConstantsMotorPerformanceDbRecord
    {
        public int Id { get; set; }

        public double HpValue { get; set; }

        public string PolesDescription { get; set; }

        public double Poles { get; set; }

        public int NumPoles { get; set; }

        public string TypePole { get; set; }
    }
}
