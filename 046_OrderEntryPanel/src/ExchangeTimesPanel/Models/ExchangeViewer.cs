/*
 * Keeps one ExchangeViewModel per Exchange in a dictionary and tells subscribers when a model is
 * added, removed, rebuilt or moved. The manager-driven calls from ExchangeTimesPlugin therefore
 * reach the UI only as view models. CreateViewModel turns an exchange's converted begin time and
 * working time into positions by multiplying whole minutes by MINUTE_COEF. GetAreaStateByTime puts
 * the current time on a scale whose origin is just after 12:30. Calls for an exchange missing from
 * the dictionary are ignored.
 */
using System;
using System.Collections.Generic;

namespace ExchangeTimesPanel.Models
{
    internal sealed class ExchangeViewer
    {
        private const double MINUTE_COEF = 0.03472;
        private readonly TimeSpan middleTimePosition;
        private readonly Dictionary<Exchange, ExchangeViewModel> viewCollection;

        public ExchangeViewer()
        {
            viewCollection = new Dictionary<Exchange, ExchangeViewModel>();
            middleTimePosition = new TimeSpan(12, 30, 0);
        }

        internal event Action<ExchangeViewModel> OnExchangeAdded;
        internal event Action<ExchangeViewModel> OnExchangeRemoved;
        internal event Action<ExchangeViewModel> OnExchangeUpdated;
        internal event Action<ExchangeViewModel, int> OnExchangeMoved;

        internal void Add(Exchange obj)
        {
            // A repeat Add for an existing key neither replaces the model nor raises
            // OnExchangeAdded; keys match by the dictionary's default equality for Exchange.
            if (viewCollection.ContainsKey(obj))
                return;

            var viewModel = CreateViewModel(obj);

            viewCollection.Add(obj, viewModel);
            // Add requires at least one OnExchangeAdded subscriber, because this call is made
            // directly.
            OnExchangeAdded.Invoke(viewModel);
        }

        internal void Remove(Exchange obj)
        {
            if (!viewCollection.ContainsKey(obj))
                return;

            var model = viewCollection[obj];
            if (viewCollection.Remove(obj))
            {
                OnExchangeRemoved?.Invoke(model);
            }
        }

        internal AreaStateViewModel GetAreaStateByTime(TimeSpan currentTime)
        {
            double positionPercent = 0;

            // 14:00 is past 12:30, leaving 90 minutes, and 90 × 0.03472 = 3.1248. 09:00 takes the
            // else branch: 9:00 + 11:30 = 20:30 = 1230 minutes, giving 42.7056. Exactly 12:30 also
            // goes there and gives 1440 × 0.03472 = 49.9968, while 12:31 gives 0.03472.
            if (currentTime.CompareTo(middleTimePosition) == 1)
            {
                var result = currentTime.Subtract(new TimeSpan(12, 30, 0));
                // The cast drops seconds before scaling, so the position moves in whole-minute
                // steps.
                positionPercent = (int)result.TotalMinutes * MINUTE_COEF;
            }
            else
            {
                var result = currentTime.Add(new TimeSpan(11, 30, 0));
                positionPercent = (int)result.TotalMinutes * MINUTE_COEF;
            }

            return new AreaStateViewModel()
            {
                CurrentHours = currentTime.Hours,
                CurrentMinutes = currentTime.Minutes,
                PositionPercent = positionPercent,
            };
        }

        internal void Update(Exchange exchange)
        {
            if (!viewCollection.ContainsKey(exchange))
                return;

            var viewModel = CreateViewModel(exchange);
            // A freshly built model replaces the stored one, so subscribers get a different
            // instance from the one earlier events gave them.
            viewCollection[exchange] = viewModel;
            OnExchangeUpdated?.Invoke(viewModel);
        }

        internal void UpdatePosition(Exchange exchange, int index)
        {
            if (!viewCollection.ContainsKey(exchange))
                return;

            var viewModel = viewCollection[exchange];
            OnExchangeMoved?.Invoke(viewModel, index);
        }

        internal ExchangeViewModel GetExchangeViewModel(Exchange ex)
        {
            if (!viewCollection.ContainsKey(ex))
                return null;

            return viewCollection[ex];
        }

        internal void Clear()
        {
            viewCollection.Clear();
        }

        private ExchangeViewModel CreateViewModel(Exchange ex)
        {
            // Subtracting 30 minutes puts a 0:30 begin at position 0. A 9:30 begin gives (570 −
            // 30) × 0.03472 = 18.7488, and a working time of 6 h 30 min gives 390 × 0.03472 =
            // 13.5408. Begin times before 0:30 give a negative position.
            double beginTime = ((int)ex.ConvertedBeginTime.TotalMinutes - 30) * MINUTE_COEF;
            double workingTime = (int)ex.WorkingTime.TotalMinutes * MINUTE_COEF;
            var viewModel = new ExchangeViewModel()
            {
                GroupName = ex.Info.Group,
                FromTime = TimeSpanFormat(ex.ConvertedBeginTime),
                ToTime = TimeSpanFormat(ex.ConvertedEndTime),
                Name = ex.Info.Name,
                WorkingTime = ex.WorkingTime.ToString(),
                IsClosed = ex.Status == ExchangeStatus.Closed,
                BeginTimePosition = beginTime,
                WorkingTimeWidth = workingTime
            };

            return viewModel;
        }

        private string TimeSpanFormat(TimeSpan time)
        {
            // Only minutes are zero-padded and only Hours is printed, so 9:05 becomes "9:05" and
            // any whole-day part of the span is dropped.
            string min = "";
            if (time.Minutes < 10)
                min += "0";

            return $"{time.Hours}:{min + time.Minutes.ToString()}";
        }
    }

    internal class ExchangeViewModel
    {
        public string GroupName { get; set; }
        public string Name { get; set; }
        public double BeginTimePosition { get; set; }
        public double WorkingTimeWidth { get; set; }
        public bool IsClosed { get; set; }
        public string WorkingTime { get; set; }
        public string FromTime { get; set; }
        public string ToTime { get; set; }
    }

    internal struct AreaStateViewModel
    {
        public int CurrentHours { get; set; }
        public int CurrentMinutes { get; set; }
        public double PositionPercent { get; set; }
    }

    internal sealed class ItemContextParams
    {
        public string Group { get; set; }
        public string Name { get; set; }
    }
}
