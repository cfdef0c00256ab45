// Stand-in for Xamarin.CommunityToolkit's EventToCommandBehavior (the package is not served here),
// written from the app's XAML (StockTransferPage: a Switch's Toggled runs a command): a plain
// Xamarin.Forms behavior that, when the element's event named EventName is raised, runs Command with
// CommandParameter (or, when none is given, the event's args).
// Compiled once this project references Xamarin.Forms and defines XAMARIN_FORMS (see its csproj).
#if XAMARIN_FORMS
using System;
using System.Reflection;
using System.Windows.Input;
using Xamarin.Forms;

namespace Xamarin.CommunityToolkit.Behaviors
{
	public class EventToCommandBehavior : Behavior<VisualElement>
	{
		#region Bindable properties
		public static readonly BindableProperty EventNameProperty = BindableProperty.Create(nameof(EventName), typeof(string), typeof(EventToCommandBehavior), null, propertyChanged: OnEventNameChanged);
		public static readonly BindableProperty CommandProperty = BindableProperty.Create(nameof(Command), typeof(ICommand), typeof(EventToCommandBehavior), null);
		public static readonly BindableProperty CommandParameterProperty = BindableProperty.Create(nameof(CommandParameter), typeof(object), typeof(EventToCommandBehavior), null);
		#endregion

		#region Fields
		private static readonly MethodInfo s_miOnTriggerHandled = typeof(EventToCommandBehavior).GetMethod(nameof(OnTriggerHandled), BindingFlags.Instance | BindingFlags.NonPublic);
		private VisualElement m_vleElement;
		private EventInfo m_eiEvent;
		private Delegate m_dlgHandler;
		#endregion

		#region Properties
		public string EventName
		{
			get { return (string)GetValue(EventNameProperty); }
			set { SetValue(EventNameProperty, value); }
		}

		public ICommand Command
		{
			get { return (ICommand)GetValue(CommandProperty); }
			set { SetValue(CommandProperty, value); }
		}

		public object CommandParameter
		{
			get { return GetValue(CommandParameterProperty); }
			set { SetValue(CommandParameterProperty, value); }
		}
		#endregion

		#region Attaching
		protected override void OnAttachedTo(VisualElement bindable)
		{
			base.OnAttachedTo(bindable);
			m_vleElement = bindable;
			BindingContext = bindable.BindingContext;
			bindable.BindingContextChanged += Element_BindingContextChanged;
			RegisterEvent();
		}

		protected override void OnDetachingFrom(VisualElement bindable)
		{
			UnregisterEvent();
			bindable.BindingContextChanged -= Element_BindingContextChanged;
			m_vleElement = null;
			base.OnDetachingFrom(bindable);
		}

		private void Element_BindingContextChanged(object sender, EventArgs e)
		{
			BindingContext = m_vleElement?.BindingContext;
		}

		private static void OnEventNameChanged(BindableObject bindable, object oldValue, object newValue)
		{
			EventToCommandBehavior etcBehavior = (EventToCommandBehavior)bindable;
			etcBehavior.UnregisterEvent();
			etcBehavior.RegisterEvent();
		}

		/// <summary>
		/// Subscribes to the element's event named EventName, whatever its handler type.
		/// </summary>
		private void RegisterEvent()
		{
			if (m_vleElement == null || string.IsNullOrEmpty(EventName))
			{
				return;
			}
			m_eiEvent = m_vleElement.GetType().GetRuntimeEvent(EventName);
			if (m_eiEvent == null)
			{
				throw new ArgumentException("EventToCommandBehavior: no event '" + EventName + "' on " + m_vleElement.GetType().Name + ".");
			}
			m_dlgHandler = s_miOnTriggerHandled.CreateDelegate(m_eiEvent.EventHandlerType, this);
			m_eiEvent.AddEventHandler(m_vleElement, m_dlgHandler);
		}

		private void UnregisterEvent()
		{
			if (m_eiEvent != null && m_dlgHandler != null && m_vleElement != null)
			{
				m_eiEvent.RemoveEventHandler(m_vleElement, m_dlgHandler);
			}
			m_eiEvent = null;
			m_dlgHandler = null;
		}

		private void OnTriggerHandled(object sender, object eventArgs)
		{
			object objParameter = CommandParameter ?? eventArgs;
			if (Command != null && Command.CanExecute(objParameter))
			{
				Command.Execute(objParameter);
			}
		}
		#endregion
	}
}
#endif
