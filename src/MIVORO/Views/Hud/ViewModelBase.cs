/*
 * Base for view models that raise PropertyChanged when a property set through SetValue changes.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace MIVORO.Views.Hud
{
	public abstract class ViewModelBase : INotifyPropertyChanged
	{
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// The update is skipped only when the old value is non-null and equal to the new one. From
		/// null it always assigns and raises, even when going from null to null. Called from a
		/// setter, the setter's name is filled in as propertyName.
		/// </summary>
		public void SetValue<T>(ref T property, T value, [CallerMemberName] string propertyName = null)
		{
			if (property != null && property.Equals(value))
				return;

			property = value;
			OnPropertyChanged(propertyName);
        }

		protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
