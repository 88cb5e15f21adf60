/*
 * An abstract firmware manager base that adds nothing to OcaFirmwareManager beyond a protected
 * constructor.
 */
namespace Ixdalin.Omneo
{
	using Oca;
	using Oca.Occ;
	using Oca.Occ.ControlClasses.Managers;
	using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Framework;
	
    public abstract class OmneoFirmwareManager : OcaFirmwareManager
    {
		protected OmneoFirmwareManager()
			: base()
		{
		}
    }
}
