/*
 * Holds one fan selection for reports and serialization: a design set and a fail set of fan
 * values. Each set is kept twice, once as flat Design_ or Fail_ properties and once as a nested
 * FanSpec with three FanCurve objects. Every property is a data member, so the whole object graph
 * is read and written as one contract. The PDF export binds its report, detail and tables
 * templates to DesignSpec alone, and its notes template to the whole object, where HasAMCAMark
 * decides what the notes keep. Nothing in this class copies values between the flat properties and
 * the FanSpec objects.
 */
using System.Runtime.Serialization;

using Altaria.MIS.Tools.FanSelection.Core;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared
{
    /// <summary>
    /// No Name or Namespace is given, so the contract name comes from the class name and its CLR
    /// namespace; renaming or moving the class changes what serialized data must look like.
    /// </summary>
    [DataContract]
    public class FanSelectionData
    {
        /// <summary>
        /// Creates both specs so a new instance can be handed to the templates without null checks.
        /// DataContractSerializer does not run constructors when it reads, so after a read each
        /// spec holds only what the data supplied, and stays null if the data lacks it.
        /// </summary>
        public FanSelectionData( )
        {
            DesignSpec = new FanSpec( );
            FailSpec = new FanSpec( );
        }

        /// <summary>
        /// Each member is named after its property, so renaming a property means older data no
        /// longer fills it and it keeps its default.
        /// </summary>
        [DataMember]
        public string Design_SectionName { get; set; }
        [DataMember]
        public string Design_FanDuty { get; set; }
        [DataMember]
        public string Design_FanSize { get; set; }
        [DataMember]
        public string Design_QuantityOfFans { get; set; }
        [DataMember]
        public string Design_FanClass { get; set; }
        /// <summary>
        /// Numeric members default to 0 and string members to null, so an unset number cannot be
        /// told apart from a real 0.
        /// </summary>
        [DataMember]
        public double Design_MaximumRPM { get; set; }
        [DataMember]
        public double Design_WheelWidth { get; set; }
        [DataMember]
        public string Design_WheelType { get; set; }
        [DataMember]
        public string Design_FanModel { get; set; }
        [DataMember]
        public string Design_Manufacturer { get; set; }
        [DataMember]
        public string Design_ToolRevision { get; set; }
        [DataMember]
        public string Design_Title { get; set; }

        /// <summary>
        /// Each curve is a title plus all its points in one raw string; this class does not parse
        /// or check that string.
        /// </summary>
        [DataMember]
        public string Design_Curve_A_Title { get; set; }
        [DataMember]
        public string Design_Curve_A_Raw_Points { get; set; }        

        [DataMember]
        public string Design_Curve_B_Title { get; set; }
        [DataMember]
        public string Design_Curve_B_Raw_Points { get; set; }

        [DataMember]
        public string Design_Curve_C_Title { get; set; }
        [DataMember]
        public string Design_Curve_C_Raw_Points { get; set; }

        [DataMember]
        public double Design_CFMPerFan { get; set; }
        [DataMember]
        public double Design_OperatingStaticPressure { get; set; }
        [DataMember]
        public double Design_OperatingBHP { get; set; }
        /// <summary>
        /// OperatingDrHP, OperatingRPM and OperatingEfficiency are strings while the other
        /// operating values are numbers, so they hold whatever text was stored, with no range or
        /// format kept here.
        /// </summary>
        [DataMember]
        public string Design_OperatingDrHP { get; set; }
        [DataMember]
        public string Design_OperatingRPM { get; set; }
        /// <summary>
        /// Operating altitude is an int while StandardAltitude is a double, so a fractional
        /// operating altitude cannot be held.
        /// </summary>
        [DataMember]
        public int Design_OperatingAltitude { get; set; }
        [DataMember]
        public double Design_OperatingTemperature { get; set; }
        [DataMember]
        public string Design_OperatingEfficiency { get; set; }

        [DataMember]
        public double Design_StandardStaticPressure { get; set; }
        [DataMember]
        public double Design_StandardBHP { get; set; }
        [DataMember]
        public double Design_StandardAltitude { get; set; }
        [DataMember]
        public double Design_StandardTemperature { get; set; }

        [DataMember]
        public double Design_SPO_63 { get; set; }
        [DataMember]
        public double Design_SPO_125 { get; set; }
        [DataMember]
        public double Design_SPO_250 { get; set; }
        [DataMember]
        public double Design_SPO_500 { get; set; }
        [DataMember]
        public double Design_SPO_1000 { get; set; }
        [DataMember]
        public double Design_SPO_2000 { get; set; }
        [DataMember]
        public double Design_SPO_4000 { get; set; }
        [DataMember]
        public double Design_SPO_8000 { get; set; }

        [DataMember]
        public double Design_SPI_63 { get; set; }
        [DataMember]
        public double Design_SPI_125 { get; set; }
        [DataMember]
        public double Design_SPI_250 { get; set; }
        [DataMember]
        public double Design_SPI_500 { get; set; }
        [DataMember]
        public double Design_SPI_1000 { get; set; }
        [DataMember]
        public double Design_SPI_2000 { get; set; }
        [DataMember]
        public double Design_SPI_4000 { get; set; }
        [DataMember]
        public double Design_SPI_8000 { get; set; }

        /// <summary>
        /// Unlike the flat Design_ properties, this is what the PDF export passes to the report,
        /// detail and tables templates and to the chart data update.
        /// </summary>
        [DataMember]
        public FanSpec DesignSpec { get; set; }

        /// <summary>
        /// Defaults to false; the Fail_ properties and FailSpec exist whatever its value, and
        /// nothing in this class links the flag to whether they are filled.
        /// </summary>
        [DataMember]
        public bool HasFailMode { get; set; }

        /// <summary>
        /// Mirrors the Design_ group field for field, for the fail case.
        /// </summary>
        [DataMember]
        public string Fail_SectionName { get; set; }
        [DataMember]
        public string Fail_FanDuty { get; set; }
        [DataMember]
        public string Fail_FanSize { get; set; }
        [DataMember]
        public string Fail_QuantityOfFans { get; set; }
        [DataMember]
        public string Fail_FanClass { get; set; }
        [DataMember]
        public double Fail_MaximumRPM { get; set; }
        [DataMember]
        public double Fail_WheelWidth { get; set; }
        [DataMember]
        public string Fail_WheelType { get; set; }
        [DataMember]
        public string Fail_FanModel { get; set; }
        [DataMember]
        public string Fail_Manufacturer { get; set; }
        [DataMember]
        public string Fail_ToolRevision { get; set; }
        [DataMember]
        public string Fail_Title { get; set; }


        [DataMember]
        public string Fail_Curve_A_Title { get; set; }
        [DataMember]
        public string Fail_Curve_A_Raw_Points { get; set; }

        [DataMember]
        public string Fail_Curve_B_Title { get; set; }
        [DataMember]
        public string Fail_Curve_B_Raw_Points { get; set; }

        [DataMember]
        public string Fail_Curve_C_Title { get; set; }
        [DataMember]
        public string Fail_Curve_C_Raw_Points { get; set; }

        [DataMember]
        public double Fail_CFMPerFan { get; set; }
        [DataMember]
        public double Fail_OperatingStaticPressure { get; set; }
        [DataMember]
        public double Fail_OperatingBHP { get; set; }
        [DataMember]
        public string Fail_OperatingDrHP { get; set; }
        [DataMember]
        public string Fail_OperatingRPM { get; set; }
        [DataMember]
        public int Fail_OperatingAltitude { get; set; }
        [DataMember]
        public double Fail_OperatingTemperature { get; set; }
        [DataMember]
        public string Fail_OperatingEfficiency { get; set; }

        [DataMember]
        public double Fail_StandardStaticPressure { get; set; }
        [DataMember]
        public double Fail_StandardBHP { get; set; }
        [DataMember]
        public double Fail_StandardAltitude { get; set; }
        [DataMember]
        public double Fail_StandardTemperature { get; set; }

        [DataMember]
        public double Fail_SPO_63 { get; set; }
        [DataMember]
        public double Fail_SPO_125 { get; set; }
        [DataMember]
        public double Fail_SPO_250 { get; set; }
        [DataMember]
        public double Fail_SPO_500 { get; set; }
        [DataMember]
        public double Fail_SPO_1000 { get; set; }
        [DataMember]
        public double Fail_SPO_2000 { get; set; }
        [DataMember]
        public double Fail_SPO_4000 { get; set; }
        [DataMember]
        public double Fail_SPO_8000 { get; set; }

        [DataMember]
        public double Fail_SPI_63 { get; set; }
        [DataMember]
        public double Fail_SPI_125 { get; set; }
        [DataMember]
        public double Fail_SPI_250 { get; set; }
        [DataMember]
        public double Fail_SPI_500 { get; set; }
        [DataMember]
        public double Fail_SPI_1000 { get; set; }
        [DataMember]
        public double Fail_SPI_2000 { get; set; }
        [DataMember]
        public double Fail_SPI_4000 { get; set; }
        [DataMember]
        public double Fail_SPI_8000 { get; set; }

        [DataMember]
        public FanSpec FailSpec { get; set; }

        /// <summary>
        /// When false, the PDF export removes the first table from the notes template;
        /// IncludeFEINote below is its inverse.
        /// </summary>
        [DataMember]
        public bool HasAMCAMark { get; set; }
        /// <summary>
        /// Computed, never stored on its own: it is the inverse of HasAMCAMark, so the energy index
        /// note shows only for fans without the mark. Its value is serialized, but its setter
        /// ignores it on read, so it is recomputed.
        /// </summary>
        [DataMember]
        public bool IncludeFEINote { get => !HasAMCAMark; private set { } }
    }

    /// <summary>
    /// One fan's values as a unit, matching a Design_ or Fail_ group without the prefix. It differs
    /// in three ways: the title is FanTitle, each curve is a FanCurve object rather than a title
    /// and raw points string, and only this type has OperatingFanEnergyIndex.
    /// </summary>
    [DataContract]
    public class FanSpec
    {
        /// <summary>
        /// Creates all three curves so a new spec can be bound without null checks; as with
        /// FanSelectionData, a DataContractSerializer read skips this constructor.
        /// </summary>
        public FanSpec( )
        {
            CurveA = new FanCurve( );
            CurveB = new FanCurve( );
            CurveC = new FanCurve( );
        }

        [DataMember]
        public string SectionName { get; set; }
        [DataMember]
        public string FanDuty { get; set; }
        [DataMember]
        public string FanSize { get; set; }
        [DataMember]
        public string QuantityOfFans { get; set; }
        [DataMember]
        public string FanClass { get; set; }
        [DataMember]
        public double MaximumRPM { get; set; }
        [DataMember]
        public double WheelWidth { get; set; }
        [DataMember]
        public string WheelType { get; set; }
        [DataMember]
        public string FanModel { get; set; }
        [DataMember]
        public string Manufacturer { get; set; }
        [DataMember]
        public string ToolRevision { get; set; }
        [DataMember]
        public string FanTitle { get; set; }


        [DataMember]
        public FanCurve CurveA { get; set; }

        [DataMember]
        public FanCurve CurveB { get; set; }

        [DataMember]
        public FanCurve CurveC { get; set; }

        [DataMember]
        public double CFMPerFan { get; set; }
        [DataMember]
        public double OperatingStaticPressure { get; set; }
        [DataMember]
        public double OperatingBHP { get; set; }
        [DataMember]
        public string OperatingDrHP { get; set; }
        [DataMember]
        public string OperatingRPM { get; set; }
        [DataMember]
        public int OperatingAltitude { get; set; }
        [DataMember]
        public double OperatingTemperature { get; set; }
        [DataMember]
        public string OperatingEfficiency { get; set; }
        [DataMember]
        public double OperatingFanEnergyIndex { get; set; }

        [DataMember]
        public double StandardStaticPressure { get; set; }
        [DataMember]
        public double StandardBHP { get; set; }
        [DataMember]
        public double StandardAltitude { get; set; }
        [DataMember]
        public double StandardTemperature { get; set; }

        /// <summary>
        /// SPO and SPI each hold eight values, one per suffix from 63 to 8000, matching the flat
        /// groups one to one.
        /// </summary>
        [DataMember]
        public double SPO_63 { get; set; }
        [DataMember]
        public double SPO_125 { get; set; }
        [DataMember]
        public double SPO_250 { get; set; }
        [DataMember]
        public double SPO_500 { get; set; }
        [DataMember]
        public double SPO_1000 { get; set; }
        [DataMember]
        public double SPO_2000 { get; set; }
        [DataMember]
        public double SPO_4000 { get; set; }
        [DataMember]
        public double SPO_8000 { get; set; }

        [DataMember]
        public double SPI_63 { get; set; }
        [DataMember]
        public double SPI_125 { get; set; }
        [DataMember]
        public double SPI_250 { get; set; }
        [DataMember]
        public double SPI_500 { get; set; }
        [DataMember]
        public double SPI_1000 { get; set; }
        [DataMember]
        public double SPI_2000 { get; set; }
        [DataMember]
        public double SPI_4000 { get; set; }
        [DataMember]
        public double SPI_8000 { get; set; }
    }
}
