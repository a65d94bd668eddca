/*
 * Binds the shared database logic to fan_data.db and exposes one shared instance.
 */
namespace Altaria.MIS.Tools.FanSelection.Data.Shared
{
    public class FanDataDb : Db
    {
        public FanDataDb() : base(@"fan_data.db")
        {
        }
        
        public static FanDataDb Instance { get; } = new FanDataDb();
    }
}
