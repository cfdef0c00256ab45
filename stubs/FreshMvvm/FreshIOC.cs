// Stand-in for FreshMvvm's FreshIOC container (the FreshMvvm package is not served here), written from
// the app's calls: Register an instance (optionally under a name) or an implementation type, and
// Resolve<T>() / Resolve<T>(name); an unregistered concrete class is built with its public
// constructor, its parameters resolved the same way.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace FreshMvvm
{
	public interface IFreshIOC
	{
		void Register<RegisterType>(RegisterType instance, string name = null) where RegisterType : class;
		void Register<RegisterType, RegisterImplementation>() where RegisterType : class where RegisterImplementation : class, RegisterType;
		ResolveType Resolve<ResolveType>(string name = null) where ResolveType : class;
		bool TryResolve<ResolveType>(string name, out ResolveType resolvedType) where ResolveType : class;
	}

	public static class FreshIOC
	{
		private static readonly IFreshIOC s_iocContainer = new FreshSimpleContainer();

		public static IFreshIOC Container
		{
			get { return s_iocContainer; }
		}
	}

	/// <summary>
	/// Instances and implementation types keyed by (type, name).
	/// </summary>
	public class FreshSimpleContainer : IFreshIOC
	{
		#region Fields
		private readonly object m_objLock = new object();
		private readonly Dictionary<Tuple<Type, string>, object> m_dicInstances = new Dictionary<Tuple<Type, string>, object>();
		private readonly Dictionary<Tuple<Type, string>, Type> m_dicTypes = new Dictionary<Tuple<Type, string>, Type>();
		#endregion

		#region Register
		public void Register<RegisterType>(RegisterType instance, string name = null) where RegisterType : class
		{
			lock (m_objLock)
			{
				Tuple<Type, string> tplKey = Tuple.Create(typeof(RegisterType), name ?? string.Empty);
				m_dicTypes.Remove(tplKey);
				m_dicInstances[tplKey] = instance;
			}
		}

		public void Register<RegisterType, RegisterImplementation>() where RegisterType : class where RegisterImplementation : class, RegisterType
		{
			lock (m_objLock)
			{
				Tuple<Type, string> tplKey = Tuple.Create(typeof(RegisterType), string.Empty);
				m_dicInstances.Remove(tplKey);
				m_dicTypes[tplKey] = typeof(RegisterImplementation);
			}
		}

		#endregion

		#region Resolve
		public ResolveType Resolve<ResolveType>(string name = null) where ResolveType : class
		{
			return (ResolveType)Resolve(typeof(ResolveType), name);
		}

		public bool TryResolve<ResolveType>(string name, out ResolveType resolvedType) where ResolveType : class
		{
			lock (m_objLock)
			{
				object objInstance;
				Tuple<Type, string> tplKey = Tuple.Create(typeof(ResolveType), name ?? string.Empty);
				if (m_dicInstances.TryGetValue(tplKey, out objInstance))
				{
					resolvedType = (ResolveType)objInstance;
					return true;
				}
				if (m_dicTypes.ContainsKey(tplKey))
				{
					resolvedType = (ResolveType)Resolve(typeof(ResolveType), name);
					return true;
				}
			}
			resolvedType = null;
			return false;
		}

		/// <summary>
		/// A registered instance, a new instance of the registered implementation, or a new instance
		/// of the type itself when it is a concrete class.
		/// </summary>
		public object Resolve(Type typType, string name = null)
		{
			Type typBuild = typType;
			lock (m_objLock)
			{
				Tuple<Type, string> tplKey = Tuple.Create(typType, name ?? string.Empty);
				object objInstance;
				if (m_dicInstances.TryGetValue(tplKey, out objInstance))
				{
					return objInstance;
				}
				Type typRegistered;
				if (m_dicTypes.TryGetValue(tplKey, out typRegistered))
				{
					typBuild = typRegistered;
				}
				else if (name != null)
				{
					throw new InvalidOperationException("Nothing is registered for " + typType.FullName + " under the name '" + name + "'.");
				}
			}

			if (typBuild.IsAbstract || typBuild.IsInterface)
			{
				throw new InvalidOperationException("Nothing is registered for " + typType.FullName + ".");
			}

			// The public constructor with the most parameters whose types can be resolved.
			foreach (ConstructorInfo ciConstructor in typBuild.GetConstructors().OrderByDescending(c => c.GetParameters().Length))
			{
				ParameterInfo[] arrParameters = ciConstructor.GetParameters();
				object[] arrValues = new object[arrParameters.Length];
				bool blnResolved = true;
				for (int intIndex = 0; intIndex < arrParameters.Length; intIndex++)
				{
					try
					{
						arrValues[intIndex] = Resolve(arrParameters[intIndex].ParameterType);
					}
					catch (InvalidOperationException)
					{
						blnResolved = false;
						break;
					}
				}
				if (blnResolved)
				{
					return ciConstructor.Invoke(arrValues);
				}
			}
			throw new InvalidOperationException("No constructor of " + typBuild.FullName + " can be resolved.");
		}
		#endregion
	}
}
