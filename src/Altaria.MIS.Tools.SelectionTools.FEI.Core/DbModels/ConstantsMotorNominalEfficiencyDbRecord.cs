/*
 * Plain settable data row for motor nominal efficiency constants, holding horsepower and kilowatt
 * ratings alongside pole data.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels
{
    class ConstantsMotorNominalEfficiencyDbRecord
    {
        public int Id { get; set; }

        public double HpValue { get; set; }

        public double KwValue { get; set; }

        public string PolesDescription { get; set; }

        public double Poles { get; set; }

        public int NumPoles { get; set; }
    }
}
