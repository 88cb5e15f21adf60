/*
 * Models one amplifier GPIO port for data binding: mode and On raise change notifications, Label
 * gives a 1-based name, and GpioModes lists every AMP_GPIO_MODE value for a drop-down.
 */
using System;
using System.Collections.Generic;

#pragma warning disable 1720

namespace WpfApplication2
{
    public class AMP_GPIO_PORT : BasePropertyClass
    {

        private AMP_GPIO_MODE mode_;
        public AMP_GPIO_MODE mode
        {
            get { return mode_; }
            set { mode_ = value; NotifyPropertyChanged("mode"); }
        }
        /// <summary>
        /// Index is a plain field, so this Label raises no notification; Index 0 gives "GPIO 1".
        /// </summary>
        public string Label { get { return "GPIO " + (Index + 1); } }

        private bool on_;

        public bool On
        {
            get { return on_; }
            set { on_ = value; NotifyPropertyChanged("On"); }
        }

        public int Index;

        public static IEnumerable<AMP_GPIO_MODE> GpioModes { get { return EnumUtil.GetValues<AMP_GPIO_MODE>(); } }
    }
}
