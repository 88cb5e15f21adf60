using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;

namespace Ixdalin.Omneo.Helpers.Bootp
{
    /// <summary>
    /// BOOTP option allowing to specify a list of requested DHCP options to include.
    /// </summary>
    public sealed class BootpParameterRequestListOption : BootpLengthOption
    {
        private List<BootpOption.OptionId> m_parameters;

        /// <summary>
        /// Gets the list of requested parameters.
        /// </summary>
        /// <value>The list of requested parameters.</value>
        public ReadOnlyCollection<BootpOption.OptionId> Parameters
        {
            get
            {
                // A new read-only wrapper is built on every get; it reflects later changes to the
                // list but callers cannot modify it.
                return new ReadOnlyCollection<BootpOption.OptionId>(m_parameters);
            }
        }

        internal BootpParameterRequestListOption()
            :
            base(OptionId.ParameterRequestList)
        {
            // Starts empty so Unmarshal can append the option ids read from the wire.
            m_parameters = new List<OptionId>();
        }

        /// <summary>
        /// Constructs a new parameter request list option.
        /// </summary>
        /// <param name="parameters">The list of requested parameters.</param>
        public BootpParameterRequestListOption(ICollection<BootpOption.OptionId> parameters)
            :
            base(OptionId.ParameterRequestList, (byte)parameters.Count)
        {
            m_parameters = new List<BootpOption.OptionId>(parameters);
        }

        internal override void Unmarshal(BinaryReader r)
        {
            base.Unmarshal(r);
            // Each requested option id takes one byte, so Length bytes hold exactly Length ids; a
            // short stream yields fewer.
            foreach (byte param in r.ReadBytes((int)this.Length))
            {
                m_parameters.Add((BootpOption.OptionId)param);
            }
        }

        internal override void Marshal(BinaryWriter w)
        {
            base.Marshal(w);
            foreach (BootpOption.OptionId param in m_parameters)
            {
                // Ids are written one byte each in list order, matching the count given to the
                // base constructor.
                w.Write((byte)param);
            }
        }
    }
}
