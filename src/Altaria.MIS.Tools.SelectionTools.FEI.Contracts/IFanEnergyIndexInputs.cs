/*
 * IFanEnergyIndexInputs0 lists the seven members every inputs class shares and bounds T in the
 * result types. IFanEnergyIndexInputs is a separate contract exposing only Component.
 */
namespace Altaria.MIS.Tools.SelectionTools.FEI.Contracts
{
    public interface IFanEnergyIndexInputs
    {
        string Component { get; }
    }

    public interface IFanEnergyIndexInputs0
    {
        double BHP { get; set; }
        bool IsInchPoundUnit { get; set; }   
        double Cfm { get; set; }
        double TotalStaticPressure { get; set; }
        string TransmissionType { get; set; }
        double Altitude { get; set; }
        double OperatingTemperature { get; set; }
    }
}
