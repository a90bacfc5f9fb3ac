/*
 * Keeps local copies of the bridge's week and day schedules. RefreshList asks GarmeBexHelper for
 * both, and each callback replaces its own list in place and raises OnUpdateList, so listeners can
 * get two notifications per refresh.
 */
using System;
using System.Collections.Generic;
using GarmeBex;
using GarmeBex.Entities;

namespace DrareRio.Model {
  public class ScheduleModel {
    public event EventHandler OnUpdateList;
    private static ScheduleModel _instance;

    public List<DaySchedule> DaySchedulelist { get; private set; }
    public List<WeekSchedule> WeekSchedulelist { get; private set; }

    public ScheduleModel() {
      DaySchedulelist = new List<DaySchedule>();
      WeekSchedulelist = new List<WeekSchedule>();
    }

    public static ScheduleModel Instance => _instance ??= new ScheduleModel();

    public void RefreshList() {
      GarmeBexHelper.GetWeekSchedule(BuildWeekScheduleList);
      GarmeBexHelper.GetDaySchedule(BuildDayScheduleList);
    }

    private void BuildWeekScheduleList(IEnumerable<WeekSchedule> list) {
      // A null result keeps the previous list and raises no event, unlike UserModel, which clears
      // its list on null.
      if (list == null) return;
      WeekSchedulelist.Clear();
      WeekSchedulelist.AddRange(list);

      if (OnUpdateList != null) {
        OnUpdateList(this, new EventArgs());
      }
    }

    private void BuildDayScheduleList(IEnumerable<DaySchedule> dayScheduleList) {
      if (dayScheduleList == null) return;
      DaySchedulelist.Clear();
      DaySchedulelist.AddRange(dayScheduleList);

      if (OnUpdateList != null) {
        OnUpdateList(this, new EventArgs());
      }
    }
  }
}
