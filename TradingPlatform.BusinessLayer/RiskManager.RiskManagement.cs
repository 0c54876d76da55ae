using TradingPlatform.BusinessLayer.RiskManagement;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The risk plans (<see cref="RiskRulesPlan"/>) and their assignments to connections, accounts and exchanges, edited by
/// 046's risk management panel, and the check the core runs before an order goes to its vendor
/// (<see cref="CheckOrder"/>). A plan whose settings are locked (<see cref="RiskRulesPlan.IsBlocked"/>) can't be changed
/// or removed, nor can its assignments.
/// </summary>
public sealed partial class RiskManager
{
    private readonly List<RiskRulesPlan> riskRulesPlans = new();
    private readonly List<RiskRulesAssignment> riskRulesAssignments = new();

    public IReadOnlyList<RiskRulesPlan> RiskRulesPlans
    {
        get
        {
            lock (this.locker)
            {
                this.EnsureLoaded();
                return this.riskRulesPlans.ToList();
            }
        }
    }

    public IReadOnlyList<RiskRulesAssignment> RiskRulesAssignments
    {
        get
        {
            lock (this.locker)
            {
                this.EnsureLoaded();
                return this.riskRulesAssignments.ToList();
            }
        }
    }

    /// <summary>The last key sequence typed in the risk panel (kept; it unlocks nothing).</summary>
    public byte[] LastKeys { get; private set; } = Array.Empty<byte>();

    public bool TryGetRiskRulesPlan(string id, out RiskRulesPlan plan)
    {
        lock (this.locker)
        {
            this.EnsureLoaded();
            plan = this.riskRulesPlans.FirstOrDefault(p => p.Id == id);
        }
        return plan != null;
    }

    /// <summary>Adds a plan with a name no other plan has and an id not held yet.</summary>
    public bool TryAddRiskRulesPlan(RiskRulesPlan plan)
    {
        if (plan == null || string.IsNullOrWhiteSpace(plan.Name))
            return false;
        lock (this.locker)
        {
            this.EnsureLoaded();
            if (this.riskRulesPlans.Any(p => p.Id == plan.Id || p.Name == plan.Name))
                return false;
            this.riskRulesPlans.Add(plan);
            this.Store();
        }
        this.RiskPlansChanged?.Invoke();
        return true;
    }

    /// <summary>Puts the plan in place of the plan of that id, unless that one is locked or the name is another plan's.</summary>
    public bool TryEditRiskRulesPlan(string id, RiskRulesPlan plan)
    {
        if (plan == null || plan.Id != id || string.IsNullOrWhiteSpace(plan.Name))
            return false;
        lock (this.locker)
        {
            this.EnsureLoaded();
            int index = this.riskRulesPlans.FindIndex(p => p.Id == id);
            if (index < 0 || this.riskRulesPlans[index].IsBlocked || this.riskRulesPlans.Any(p => p.Id != id && p.Name == plan.Name))
                return false;
            this.riskRulesPlans[index] = plan;
            this.Store();
        }
        this.RiskPlansChanged?.Invoke();
        return true;
    }

    /// <summary>Removes a plan no assignment uses and that isn't locked.</summary>
    public bool TryRemoveRiskRulesPlan(string id)
    {
        lock (this.locker)
        {
            this.EnsureLoaded();
            var plan = this.riskRulesPlans.FirstOrDefault(p => p.Id == id);
            if (plan == null || plan.IsBlocked || this.riskRulesAssignments.Any(a => a.ContainerId == id))
                return false;
            this.riskRulesPlans.Remove(plan);
            this.Store();
        }
        this.RiskPlansChanged?.Invoke();
        return true;
    }

    /// <summary>Adds an assignment of a held plan (its id not held yet).</summary>
    public bool TryAddRiskRulesAssignment(RiskRulesAssignment assignment)
    {
        if (assignment == null)
            return false;
        lock (this.locker)
        {
            this.EnsureLoaded();
            if (!this.riskRulesPlans.Any(p => p.Id == assignment.ContainerId) || this.riskRulesAssignments.Any(a => a.UniqueId == assignment.UniqueId))
                return false;
            this.riskRulesAssignments.Add(assignment);
            this.Store();
        }
        return true;
    }

    /// <summary>Puts the assignment in place of the one of that id, unless the plan of either is locked.</summary>
    public bool TryEditRiskRulesAssignment(string assignmentId, RiskRulesAssignment assignment)
    {
        if (assignment == null)
            return false;
        lock (this.locker)
        {
            this.EnsureLoaded();
            int index = this.riskRulesAssignments.FindIndex(a => a.UniqueId == assignmentId);
            var newPlan = this.riskRulesPlans.FirstOrDefault(p => p.Id == assignment.ContainerId);
            if (index < 0 || newPlan == null || newPlan.IsBlocked || this.IsBlocked(this.riskRulesAssignments[index])
                || this.riskRulesAssignments.Any(a => a.UniqueId == assignment.UniqueId && a.UniqueId != assignmentId))
                return false;
            this.riskRulesAssignments[index] = assignment;
            this.Store();
        }
        return true;
    }

    /// <summary>Removes the assignment of that id, unless its plan is locked.</summary>
    public bool TryRemoveRiskRulesAssignment(string assignmentId)
    {
        lock (this.locker)
        {
            this.EnsureLoaded();
            var assignment = this.riskRulesAssignments.FirstOrDefault(a => a.UniqueId == assignmentId);
            if (assignment == null || this.IsBlocked(assignment) || !this.riskRulesAssignments.Remove(assignment))
                return false;
            this.Store();
            return true;
        }
    }

    /// <summary>Takes a key sequence typed in the risk panel.</summary>
    public void SetBytes(byte[] keys) => this.LastKeys = keys ?? Array.Empty<byte>();

    private bool IsBlocked(RiskRulesAssignment assignment)
        => this.riskRulesPlans.FirstOrDefault(p => p.Id == assignment.ContainerId)?.IsBlocked == true;

    /// <summary>
    /// Why the order is refused by a rule of an active assignment covering its account and symbol, or null. The plan of
    /// a refusing rule starts its settings lock (where it locks them).
    /// </summary>
    public string CheckOrder(PlaceOrderRequestParameters request)
    {
        if (request == null)
            return null;
        List<(RiskRulesAssignment Assignment, RiskRulesPlan Plan)> covering;
        lock (this.locker)
        {
            this.EnsureLoaded();
            if (this.riskRulesAssignments.Count == 0)
                return null;
            covering = this.riskRulesAssignments
                .Where(a => a.IsActive && a.Covers(request.Account, request.Symbol))
                .Select(a => (a, this.riskRulesPlans.FirstOrDefault(p => p.Id == a.ContainerId)))
                .Where(x => x.Item2 != null)
                .ToList();
        }
        if (covering.Count == 0)
            return null;
        var context = new RiskCheckContext { Request = request, Account = request.Account, Symbol = request.Symbol, UtcNow = Core.Instance.TimeUtils.DateTimeUtcNow };
        foreach (var (_, plan) in covering)
            foreach (var rule in plan.Rules.Where(r => r.IsActive))
            {
                string refusal = rule.Check(context);
                if (refusal == null)
                    continue;
                plan.StartBlocking(context.UtcNow);
                lock (this.locker)
                    this.Store(); // the lock's start is kept with the settings
                return $"Risk plan '{plan.Name}': {refusal}";
            }
        return null;
    }
}
