/*
 * Routes timing and counting calls either to Windows performance counters or to a no-op container,
 * chosen on each access by AssemblySettings.Current.UsePerformanceCounter. The real container is
 * kept per thread; when it is built it recreates the GaugeFX counter category and holds one
 * averaging timer per TimerType and one averaging counter per CounterType, each paired with a base
 * counter. A timer is driven by StartOrResume, Pause and Stop, and a counter by Increment and
 * EndOperation. The base count grows once per Stop or EndOperation and divides the accumulated
 * total to give Average.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Text;
using System.Threading;


namespace DravoTec.WinForms.Gauge.Performance
{
	internal class GfxPerformance
	{
		private static IPerformanceContainer Current
		{
			get
			{
				// The setting is read on every access, so later calls follow it if it changes.
				if( AssemblySettings.Current.UsePerformanceCounter )
					return WindowsPerformanceCounterContainer.Current;
				return EmptyPerformanceContainer.Current;
			}
		}

		public const string CategoryName = "GaugeFX";
		
		/// <summary>
		/// Because of Conditional, calls to these five methods, including evaluation of their
		/// arguments, are dropped from any caller built without the PERFORMANCE symbol;
		/// PerformanceSummary has no such attribute.
		/// </summary>
		[Conditional( "PERFORMANCE" )]
		public static void StartOrResumeTimer( TimerType timer )
		{
			Current.Timer( timer ).StartOrResume();
		}

		[Conditional( "PERFORMANCE" )]
		public static void PauseTimer( TimerType timer )
		{
			Current.Timer( timer ).Pause();
		}

		[Conditional( "PERFORMANCE" )]
		public static void StopTimer( TimerType timer )
		{
			Current.Timer( timer ).Stop();
		}
		
		[Conditional( "PERFORMANCE" )]
		public static void IncrementCounter( CounterType counter )
		{
			Current.Counter( counter ).Increment();
		}

		[Conditional( "PERFORMANCE" )]
		public static void EndCounterOperation( CounterType counter )
		{
			Current.Counter( counter ).EndOperation();
		}

		public static string PerformanceSummary()
		{
			return Current.PerformanceSummary();
		}

		#region Private types

		/// <summary>
		/// Singleton used when counters are off: every TimerType maps to one shared timer and every
		/// CounterType to one shared counter, and their operations do nothing.
		/// </summary>
		private class EmptyPerformanceContainer : IPerformanceContainer
		{
			public static IPerformanceContainer Current
			{
				get { return s_current; }
			}

			#region IPerformanceContainer Members

			public string PerformanceSummary()
			{
				return string.Empty;
			}

			public IAveragePerformanceTimer Timer( TimerType timerType )
			{
				return m_timer;
			}

			public IAveragePerformanceCounter Counter(CounterType counterType)
			{
				return m_counter;
			}

			#endregion

			static EmptyPerformanceContainer()
			{
				s_current = new EmptyPerformanceContainer();
			}

			private EmptyPerformanceContainer()
			{
				m_timer = new AveragePerformanceTimer();
				m_counter = new AveragePerformanceCounter();
			}

			private abstract class BaseAveragePerformance : IAveragePerformance
			{
				#region IAveragePerformance Members

				public string Name
				{
					get { return GetType().Name; }
				}

				public float Average
				{
					// Throws because IsAverageAvailable is false here; callers are expected to
					// check IsAverageAvailable first, as the summary code does.
					get { throw new InvalidOperationException(); }
				}

				public bool IsAverageAvailable
				{
					get { return false; }
				}

				#endregion
			}

			private sealed class AveragePerformanceCounter : BaseAveragePerformance,
				IAveragePerformanceCounter
			{
				#region IAveragePerformanceCounter Members

				public void EndOperation()
				{
				}

				public void Increment()
				{
				}

				#endregion
			}

			private sealed class AveragePerformanceTimer : BaseAveragePerformance,
				IAveragePerformanceTimer
			{
				#region IAveragePerformanceTimer Members

				public void StartOrResume()
				{
				}

				public void Pause()
				{
				}

				public void Stop()
				{
				}

				#endregion
			}
			
			private static EmptyPerformanceContainer s_current;

			private AveragePerformanceCounter m_counter;
			private AveragePerformanceTimer m_timer;
		}

		private class WindowsPerformanceCounterContainer : IPerformanceContainer
		{
			public static IPerformanceContainer Current
			{
				get
				{
					IPerformanceContainer result = null;
					// The lock guards the shared Hashtable, which is keyed by the Thread object;
					// each thread gets its own container, created on that thread's first access.
					lock( s_lock )
					{
						result = m_monitors[ Thread.CurrentThread ] as
							IPerformanceContainer;
						if( result == null )
						{
							result = new WindowsPerformanceCounterContainer();
							m_monitors[ Thread.CurrentThread ] = result;
						}
					}
					return result;
				}
			}

			#region IPerformanceContainer Members

			public IAveragePerformanceTimer Timer( TimerType timerType )
			{
				// Timers and counters share one Hashtable; boxed values of different enum types
				// never compare equal, so a TimerType and a CounterType with the same number are
				// separate keys, and the as cast yields null if the key holds the other kind.
				return m_performances[ timerType ] as IAveragePerformanceTimer;
			}

			public IAveragePerformanceCounter Counter( CounterType counterType )
			{
				return m_performances[ counterType ] as IAveragePerformanceCounter;
			}

			public string PerformanceSummary()
			{
				StringBuilder sb = new StringBuilder();
				// Only timers are listed, one line each, such as "Avg <name>: 12.5", or "NA"
				// before that timer's first Stop.
				foreach( TimerType timer in Enum.GetValues( typeof(TimerType) ) )
				{
					IAveragePerformance timerPerf = Timer( timer );
					sb.Append( string.Format( "Avg {0}: {1}", timerPerf.Name, 
						timerPerf.IsAverageAvailable ? timerPerf.Average.ToString() : "NA" ) );
					sb.Append( Environment.NewLine );
				}

				return sb.ToString();
			}

			#endregion

			static WindowsPerformanceCounterContainer()
			{
				s_lock = new object();
				m_monitors = new Hashtable();
			}

			private WindowsPerformanceCounterContainer()
			{
				m_performances = new Hashtable();
				// Deleting first lets the category be recreated from the current enum values; the
				// loops fill the creation data collection, which is registered in one Create call,
				// so all performance objects must be constructed before that call.
				if( PerformanceCounterCategory.Exists( CategoryName ) )
					PerformanceCounterCategory.Delete( CategoryName );

				CounterCreationDataCollection counters = new CounterCreationDataCollection();
				foreach( TimerType timer in Enum.GetValues( typeof(TimerType) ) )
					m_performances[ timer ] = new AveragePerformanceTimer( timer, counters );
				foreach( CounterType counter in Enum.GetValues( typeof(CounterType) ) )
					m_performances[ counter ] = new AveragePerformanceCounter( counter, counters );

				PerformanceCounterCategory.Create( CategoryName, string.Empty, PerformanceCounterCategoryType.SingleInstance, counters );
			}

			private abstract class BaseAveragePerformance
			{
				protected BaseAveragePerformance( CounterCreationDataCollection collection, string name )
				{
					m_name = name;
					// The average counter and its base counter are added together, average first,
					// as AverageCount64 and AverageTimer32 each need the base counter that follows
					// them; the container registers them when it creates the category.
					collection.Add( CreateAverageCategory() );

					CounterCreationData baseCounter = new CounterCreationData();
					baseCounter.CounterName = "Base." + Name;
					baseCounter.CounterType = PerformanceCounterType.AverageBase;
					collection.Add( baseCounter );
				}

				#region IAveragePerformance Members

				public string Name
				{
					get { return m_name; }
				}
				#endregion

				protected PerformanceCounter BaseCounter
				{
					get
					{
						// Opened writable on first use and zeroed, so the system counter starts
						// from the same point as m_baseCount.
						if( m_baseCounter == null )
						{
							m_baseCounter = new PerformanceCounter( CategoryName,
								"Base." + Name, false );
							m_baseCounter.RawValue = 0;
						}
						return m_baseCounter;
					}
				}

				public bool IsAverageAvailable
				{
					// Average divides by BaseCount, so it is only meaningful once at least one
					// operation has ended.
					get { return ! ( m_baseCount == 0 ); }
				}
				
				protected void IncrementBaseCount()
				{
					++m_baseCount;
					BaseCounter.Increment();
				}

				protected int BaseCount
				{
					get { return m_baseCount; }
				}

				protected abstract CounterCreationData CreateAverageCategory();
				
				private readonly string m_name;
				private PerformanceCounter m_baseCounter;
				private int m_baseCount;
			}

			private sealed class AveragePerformanceCounter : BaseAveragePerformance,
				IAveragePerformanceCounter
			{
				public AveragePerformanceCounter( CounterType type,
					CounterCreationDataCollection collection )
					: base( collection, AutoEnum.GetNameCounterType( type ) )
				{
				}
				
				protected override CounterCreationData CreateAverageCategory()
				{
					CounterCreationData averageCounter = new CounterCreationData();
					averageCounter.CounterName = "Avg." + Name;
					averageCounter.CounterType = PerformanceCounterType.AverageCount64;
					return averageCounter;
				}
				
				private PerformanceCounter AverageCounter
				{
					get
					{
						if( m_averageCounter == null )
						{
							
							m_averageCounter = new PerformanceCounter( CategoryName,
								"Avg." + Name, false );
							m_averageCounter.RawValue = 0;
						}
						return m_averageCounter;
					}
				}

				#region IAveragePerformance Members

				/// <summary>
				/// Mean number of increments per finished operation: 6 Increment calls across 3
				/// EndOperation calls give 2.
				/// </summary>
				public float Average
				{
					get { return (float)m_count / (float)BaseCount; }
				}

				#endregion

				#region IAveragePerformanceCounter Members

				public void EndOperation()
				{
					IncrementBaseCount();
				}

				public void Increment()
				{
					++m_count;
					// Both the local tally and the system counter advance; only the local tally
					// feeds Average.
					AverageCounter.Increment();
				}

				#endregion

				private PerformanceCounter m_averageCounter;
				private int m_count;
			}

			private sealed class AveragePerformanceTimer : BaseAveragePerformance,
				IAveragePerformanceTimer
			{
				public AveragePerformanceTimer( TimerType type,
					CounterCreationDataCollection collection )
					: base( collection, AutoEnum.GetNameTimerType( type ) )
				{
					m_watch = new Stopwatch();
				}
				
				protected override CounterCreationData CreateAverageCategory()
				{
					CounterCreationData averageCounter = new CounterCreationData();
					averageCounter.CounterName = "Avg." + Name;
					averageCounter.CounterType = PerformanceCounterType.AverageTimer32;
					return averageCounter;
				}
				
				private PerformanceCounter AverageCounter
				{
					get
					{
						if( m_averageCounter == null )
						{
							
							m_averageCounter = new PerformanceCounter( CategoryName,
								"Avg." + Name, false );
							m_averageCounter.RawValue = 0;
						}
						return m_averageCounter;
					}
				}

				#region IAveragePerformance Members

				public float Average
				{
					get { return (float)m_elapsedMilliseconds / (float)BaseCount; }
				}

				#endregion

				#region IAveragePerformanceTimer Members

				public void StartOrResume()
				{
					// Reset before Start makes each segment measure only itself; the running total
					// lives in m_elapsedMilliseconds, which is what lets a paused timer resume.
					if( m_watch.IsRunning )
						throw new InvalidOperationException( "The watch is still running." );

					m_watch.Reset();
					m_watch.Start();
				}

				public void Pause()
				{
					// Pausing a watch that is not running throws, so Stop checks IsRunning before
					// calling Pause.
					if( ! m_watch.IsRunning )
						throw new InvalidOperationException( "The watch is not running." );

					m_watch.Stop();
					m_elapsedMilliseconds += m_watch.ElapsedMilliseconds;
					// The system counter receives raw ticks multiplied by
					// c_millionIterationProofTick, while the in-process total above is kept in
					// milliseconds.
					AverageCounter.IncrementBy( m_watch.ElapsedTicks * c_millionIterationProofTick );

					m_watch.Reset();
				}

				/// <summary>
				/// Ends one measured operation by pausing if needed and then counting it in the
				/// base. Example: segments of 30 and 20 ms followed by Stop give Average 50;
				/// another 70 ms run and Stop give 120 / 2 = 60.
				/// </summary>
				public void Stop()
				{
					if( m_watch.IsRunning )
						this.Pause();

					IncrementBaseCount();
				}

				#endregion

				private Stopwatch m_watch;
				private PerformanceCounter m_averageCounter;
				private long m_elapsedMilliseconds;
			}
			
			private static Hashtable m_monitors;
			private static object s_lock;
			
			private Hashtable m_performances;
			private const int c_millionIterationProofTick = 1000;
		}
		#endregion
	}
}
