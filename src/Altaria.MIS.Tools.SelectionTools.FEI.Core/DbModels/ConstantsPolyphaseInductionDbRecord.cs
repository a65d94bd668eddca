/*
 * Settable data row of polyphase induction constants, holding horsepower, pole description, value
 * and count, and a TypePole label.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels
{
    class ConstantsPolyphaseInductionDbRecord
    {
        public int Id { get; set; }

        public double HpValue { get; set; }

        public string PolesDescription { get; set; }

        public double Poles { get; set; }

        public int NumPoles { get; set; }

        public string TypePole { get; set; }
    }
}
