/*
 * Animates an indicator linearly from a starting value to the value the indicator reports when the
 * player is created, over the indicator's AnimationSpan, driven by a WinForms timer ticking about
 * every 50 ms. Each tick recomputes the played value from elapsed clock time and asks the
 * indicator to redraw. Once the target is reached, the tick hands the final value back through
 * SetFinalValue and stops. Call Start after construction; Stop and Abort release the timer, after
 * which IsPlaying is false.
 */
using System;
using System.Windows.Forms;

namespace DravoTec.WinForms.Gauge
{
    internal class AnimationPlayer : IDisposable
    {
        Timer m_timer;
        readonly Indicator m_indicator;
        readonly double m_initialValue;
        readonly double m_newValue;
        DateTime m_startTime;
        int m_frameCount;
        double m_playedValue;
        
        public AnimationPlayer(Indicator indicator, double initialValue)
        {
            m_indicator = indicator;
            m_playedValue = m_initialValue = initialValue;
            // The target is read from the indicator here, so the indicator must already hold the
            // new value when the player is built.
            m_newValue = m_indicator.GetNumericalValue();
            m_timer = new Timer();
            m_timer.Interval = 50;
            m_timer.Tick += new EventHandler(timer_Tick);
        }

        #region IDisposable Members

        public void Dispose()
        {
            if (m_timer != null)
            {
                m_timer.Dispose();
            }
        }

        #endregion

        public void Start()
        {
            m_startTime = DateTime.Now;
            m_timer.Start();
        }

        public bool IsPlaying
        {
            get
            {
                return m_timer != null && m_timer.Enabled;
            }
        }

        public double CurrentPlayedValue
        {
            get
            {
                return m_playedValue;
            }
        }

        private double ComputePlayedValue(TimeSpan span)
        {
            double deltaSec = span.TotalSeconds;
            int sign = Math.Sign(m_newValue - m_initialValue);
            // k is seconds per unit of change. Example: span 2 s, from 10 to 50 gives sign 1 and k
            // = 2 / 40 = 0.05, so after 1 s y = 1 / 0.05 + 10 = 30. With a zero span and differing
            // values, y becomes infinite and is clamped to the target.
            double k = m_indicator.AnimationSpan.TotalSeconds / (sign * (m_newValue - m_initialValue));
            double y = sign * deltaSec / k + m_initialValue;
            // Clamping stops overshoot past the target. It also makes the exact equality test in
            // timer_Tick succeed, because y is then assigned m_newValue itself.
            if (sign == 1 && y > m_newValue || sign == -1 && y < m_newValue)
            {
                y = m_newValue;
            }
            return y;
        }

        private TimeSpan GetCurrentTimeSpan()
        {
            return new TimeSpan(DateTime.Now.Ticks - m_startTime.Ticks);
        }

        private void timer_Tick(object sender, EventArgs e)
        {
            m_frameCount++;
            TimeSpan span = GetCurrentTimeSpan();
            m_playedValue = ComputePlayedValue(span);
            m_indicator.NotifyThatDisplayedValueHasChanged();
            if (m_playedValue == m_newValue)
            {
                m_indicator.SetFinalValue(new NumericalValue(m_newValue, m_indicator.NullValue, false), false);
                this.Stop();
            }
        }

        public int FramesPerSecond
        {
            get
            {
                TimeSpan span = GetCurrentTimeSpan();
                // This averages over the whole run since Start, because the frame count is never
                // reset.
                return (int)Math.Floor((double)m_frameCount / span.TotalSeconds);
            }
        }

        public void Stop()
        {
            if (m_timer != null)
            {
                m_timer.Stop();
                m_timer.Dispose();
                m_timer = null;
            }
        }

        public void Abort()
        {
            // Abort jumps straight to the target and passes true to SetFinalValue, where a normal
            // finish passes false.
            m_playedValue = m_newValue;
            m_indicator.SetFinalValue(new NumericalValue(m_newValue, m_indicator.NullValue, false), true);
            this.Stop();
        }
    }
}
