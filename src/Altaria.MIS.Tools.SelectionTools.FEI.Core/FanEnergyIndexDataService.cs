/*
 * Reads fixed lookup tables for the fan energy index from the SQLite file "fan_energy_index.db"
 * through Dapper and keeps them in one shared instance reached through Instance. Each table getter
 * checks its own field first; on the first call it opens a connection, runs a fixed SELECT inside
 * a transaction, stores the rows as an array and returns that array, and later calls return the
 * stored array without touching the database. GetMotorLookupPower is the exception: its result
 * depends on its argument, so it queries on every call and caches nothing.
 */
using System.Linq;
using Dapper;
using Microsoft.Data.Sqlite;
using Altaria.MIS.Tools.SelectionTools.FEI.Core.DbModels;
using Altaria.MIS.Tools.SelectionTools.FEI.Core.Shared;

namespace Altaria.MIS.Tools.SelectionTools.FEI.Core;

/// <summary>
/// The constructor is private, so the static Instance is the only object, and every caller shares
/// the cached arrays held in its fields.
/// </summary>
internal class FanEnergyIndexDataService
{
    #region Private members
    
    /// <summary>
    /// Each cache field stays null until its getter succeeds once. After that, every caller
    /// receives the same array instance, so a change to an element is seen by all later callers.
    /// </summary>
    private ConstantsReferenceFanMotorEfficiency51DbRecord[] _constantsReferenceFanMotorEfficiency;
    private ConstantsMotorNominalEfficiencyDbRecord[] _constantsMotorNominalEfficiency;
    private RpmPolesConversionDbRecord[] _rpmPolesConversion;
    private ConstantsMotorPerformanceDbRecord[] _motorPerformance;
    private ConstantsPolyphaseInductionDbRecord[] _polyphaseInduction;
    private ConstantsVfdPerformanceDbRecord[] _vfdPerformance;

    #endregion

    #region Singleton Instance

    /// <summary>
    /// Provides access to the singleton instance of the <see cref="FanEnergyIndexDataService"/>.
    /// </summary>
    /// <value>The instance.</value>
    internal static FanEnergyIndexDataService Instance { get; }
    /// <summary>
    /// Prevents a default instance of the <see cref="FanEnergyIndexDataService"/> class from being created.
    /// </summary>
    private FanEnergyIndexDataService() { }
    /// <summary>
    /// Initializes the <see cref="FanEnergyIndexDataService"/> class.
    /// </summary>
    static FanEnergyIndexDataService()
    {
        // The runtime runs the static constructor once, before Instance is first read, so Instance
        // is never null when a caller reads it.
        Instance = new FanEnergyIndexDataService();
    }

    #endregion

    #region Public members


    /// <summary>
    /// Gets the constants reference from fan motor efficiency 5.1.
    /// </summary>
    internal ConstantsReferenceFanMotorEfficiency51DbRecord[] GetConstantsReferenceFanMotorEfficiency51()
    {
        // The check is for null rather than for an empty array. A table with zero rows caches an
        // empty array, and later calls return it without querying again.
        if (_constantsReferenceFanMotorEfficiency is not null) return _constantsReferenceFanMotorEfficiency;

        // The using declarations dispose the transaction and then the connection when the method
        // returns. If the query throws, the field is never assigned, so the next call tries the
        // database again.
        using var conn = Db.CreateOpenConnection("fan_energy_index.db");
        using var trans = conn.BeginTransaction();
        // The AS aliases turn the snake_case column names into the property names of the record
        // type, because Dapper maps columns to properties by name.
        const string query = @"
                SELECT   id                   AS Id
                       , min_motor_output_power_kw AS MinMotorOutputPowerKw
                       , max_motor_output_power_kw AS MaxMotorOutputPowerKw
                       , min_motor_output_power_bhp AS MinMotorOutputPowerBhp
                       , max_motor_output_power_bhp AS MaxMotorOutputPowerBhp
                       , coefficient_a AS CoefficientA
                       , coefficient_b AS CoefficientB
                       , coefficient_c AS CoefficientC
                       , coefficient_d AS CoefficientD
                       , coefficient_e AS CoefficientE
                FROM constants_reference_fan_motor_efficiency_5_1
            ";

        // ToArray reads every row while the connection and transaction are still open. After that,
        // the cached array no longer depends on the disposed connection.
        _constantsReferenceFanMotorEfficiency = conn.Query<ConstantsReferenceFanMotorEfficiency51DbRecord>(query, null, trans).ToArray();
        // The transaction only reads, so Commit just ends it before disposal and changes no data.
        trans.Commit();
        return _constantsReferenceFanMotorEfficiency;
        }
    
    internal ConstantsReferenceFanMotorEfficiency51DbRecord[] GetConstantsReferenceFanMotorEfficiency6263()
    {
        if (_constantsReferenceFanMotorEfficiency is not null) return _constantsReferenceFanMotorEfficiency;

        using var conn = Db.CreateOpenConnection("fan_energy_index.db");
        using var trans = conn.BeginTransaction();
        const string query = @"
                    SELECT   id                   AS Id
                           , min_motor_output_power_kw AS MinMotorOutputPowerKw
                           , max_motor_output_power_kw AS MaxMotorOutputPowerKw
                           , min_motor_output_power_bhp AS MinMotorOutputPowerBhp
                           , max_motor_output_power_bhp AS MaxMotorOutputPowerBhp
                           , coefficient_a AS CoefficientA
                           , coefficient_b AS CoefficientB
                           , coefficient_c AS CoefficientC
                           , coefficient_d AS CoefficientD
                           , coefficient_e AS CoefficientE
                    FROM constants_reference_fan_motor_efficiency_5_1
                ";

        _constantsReferenceFanMotorEfficiency = conn.Query<ConstantsReferenceFanMotorEfficiency51DbRecord>(query, null, trans).ToArray();
        trans.Commit();
        return _constantsReferenceFanMotorEfficiency;
    }

    /// <summary>
    /// Gets the constants motor nominal efficiency.
    /// </summary>
    internal ConstantsMotorNominalEfficiencyDbRecord[] GetConstantsMotorNominalEfficiency()
    {
        // This uses the same lazy caching as the other table getters, keyed on its own field, so
        // it is independent of the other tables.
        if (_constantsMotorNominalEfficiency is not null) return _constantsMotorNominalEfficiency;
        
        using var conn = Db.CreateOpenConnection("fan_energy_index.db");
        using var trans = conn.BeginTransaction();
        const string query = @"
                SELECT   id    AS Id
                       , hp_value AS HpValue
                       , kw_value AS KwValue
                       , poles_description AS PolesDescription
                       , poles AS Poles
                       , num_poles AS NumPoles
                FROM constants_motor_nominal_efficiency
           ";

        _constantsMotorNominalEfficiency = conn.Query<ConstantsMotorNominalEfficiencyDbRecord>(query, null, trans).ToArray();
        trans.Commit();
        return _constantsMotorNominalEfficiency;
    }

    /// <summary>
    /// Gets max hp value compared to the motor power.
    /// </summary>
    internal MotorLookupPowerDbRecord[] GetMotorLookupPower(double motorPower)
    {
        // Nothing is cached here because each motorPower value can select a different row.
        using var conn = Db.CreateOpenConnection("fan_energy_index.db");
        using var trans = conn.BeginTransaction();
        
        // The subquery finds the smallest distance between any hp_value and motorPower. The outer
        // query keeps the rows at that distance, and MAX picks the larger value when two are
        // equally close. For example, with hp_value rows 5, 7.5 and 10 and a motorPower of 6.25,
        // the distances are 1.25, 1.25 and 3.75, so rows 5 and 7.5 remain and the result is 7.5.
        // The aggregate without GROUP BY returns one row, and that row's HpValue is NULL if the
        // table is empty.
        const string query = @"
                    SELECT Max(hp_value) AS HpValue
                    FROM constants_motor_nominal_efficiency  
                    WHERE ABS(hp_value - @motorPower) = (
                                                        SELECT MIN(ABS(hp_value - @motorPower))  
                                                        FROM constants_motor_nominal_efficiency  
                                                        ORDER BY ABS(hp_value - @motorPower) 
                                                      ) ;  
                ";

        // The anonymous object binds one value to every @motorPower placeholder as a query
        // parameter, so the number is never spliced into the SQL text.
        var result = conn.Query<MotorLookupPowerDbRecord>(query, new DynamicParameters(new
        {
            motorPower
        }), trans).ToArray();

        trans.Commit();
        return result;
    }

    /// <summary>
    /// Gets nominal rpm given the number of pole.
    /// </summary>
    internal RpmPolesConversionDbRecord[] GetRpmPolesConversion()
    {
        // The pole-to-rpm table is cached the same way, so it is loaded once on the first call and
        // then shared.
        if (_rpmPolesConversion is not null) return _rpmPolesConversion;
     
        using var conn = Db.CreateOpenConnection("fan_energy_index.db");
        using var trans = conn.BeginTransaction();
        // The query returns the whole table, so any selection by number of poles happens in the
        // caller over the returned array.
        const string query = @"
                    SELECT   id   AS Id
                           , num_poles AS NumPoles
                           , nominal_rpm AS NominalRpm
                    FROM rpm_poles_conversion
                ";

        _rpmPolesConversion = conn.Query<RpmPolesConversionDbRecord>(query, null, trans).ToArray();
        trans.Commit();
        return _rpmPolesConversion;
    }

    /// <summary>
    /// Gets the motor performance.
    /// </summary>
    internal ConstantsMotorPerformanceDbRecord[] GetConstantsMotorPerformance()
    {
        // The motor performance rows are loaded once and shared; a failed load leaves the field
        // null so that it can be retried.
        if (_motorPerformance is not null) return _motorPerformance;

        using var conn = Db.CreateOpenConnection("fan_energy_index.db");
        using var trans = conn.BeginTransaction();
        const string query = @"
                    SELECT   id   AS Id
                           , hp_value AS HpValue
                           , poles_description AS PolesDescription
                           , poles AS Poles 
                           , num_poles AS NumPoles
                           , type_pole AS TypePole
                    FROM constants_motor_performance
                ";

        // TypePole is read with each row so that callers can tell rows apart where HpValue and
        // pole count match.
        _motorPerformance = conn.Query<ConstantsMotorPerformanceDbRecord>(query, null, trans).ToArray();
        trans.Commit();
        return _motorPerformance;
    }

    /// <summary>
    /// Gets constants vfd performance.
    /// </summary>
    internal ConstantsVfdPerformanceDbRecord[] GetConstantsVfdPerformance()
    {
        // The VFD performance table is cached on first use like the others.
        if (_vfdPerformance is not null) return _vfdPerformance;

        using var conn = Db.CreateOpenConnection("fan_energy_index.db");
        using var trans = conn.BeginTransaction();
        const string query = @"
                    SELECT   id   AS Id
                           , hp_value AS HpValue
                           , performance_value AS PerformanceValue
                           , type_constant AS TypeConstant
                    FROM constants_vfd_performance
                ";

        // TypeConstant comes back with each row, so one array holds every constant type, and
        // callers filter it by that column.
        _vfdPerformance = conn.Query<ConstantsVfdPerformanceDbRecord>(query, null, trans).ToArray();
        trans.Commit();

        return _vfdPerformance;
    }

    /// <summary>
    /// Gets constants polyphase induction.
    /// </summary>
    internal ConstantsPolyphaseInductionDbRecord[] GetConstantsPolyphaseInduction()
    {
        // The polyphase induction table is loaded once on first call and shared after that.
        if (_polyphaseInduction is not null) return _polyphaseInduction;
        
        using var conn = Db.CreateOpenConnection("fan_energy_index.db");
        using var trans = conn.BeginTransaction();
        const string query = @"
                    SELECT   id   AS Id
                           , hp_value AS HpValue
                           , poles_description AS PolesDescription
                           , poles AS Poles 
                           , num_poles AS NumPoles
                           , type_pole AS TypePole
                    FROM constants_polyphase_induction_motor_performance
                ";

        // This reads the same column set as the motor performance query, but from a different
        // table, into its own record type and its own cache field.
        _polyphaseInduction = conn.Query<ConstantsPolyphaseInductionDbRecord>(query, null, trans).ToArray();
        trans.Commit();

        return _polyphaseInduction;
    }
    
    #endregion
}
