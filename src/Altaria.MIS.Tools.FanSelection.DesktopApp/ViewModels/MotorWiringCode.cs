/*
 * Wiring codes numbered from 1: BareFan 1, FanReferenceWithMotor 2, Vfd 3.
 */
namespace Altaria.MIS.Tools.FanSelection.DesktopApp.ViewModels
{
    public enum MotorWiringCode
    {
        BareFan = 1, FanReferenceWithMotor, Vfd
    }
}
